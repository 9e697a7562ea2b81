Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Une version éditée de la liste comptable d'un type de cotisation (ede.COT_VERSION_LISTE_COMPTA).</summary>
  Public Class VersionListeCompta

    Private Sub New(dRow As DataRow)
      NumeroVersion = CInt(dRow("NumeroVersion"))
      DateEditionVersion = CDate(dRow("DtEditionVersion"))
    End Sub

    Public ReadOnly Property NumeroVersion As Integer
    Public ReadOnly Property DateEditionVersion As DateTime

    ''' <summary>La version d'un type de cotisation, ou Nothing.</summary>
    Public Shared Function Load(typCotis As TypeCotisation, numeroVersion As Integer) As VersionListeCompta
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_VERSION_LISTE_COMPTA",
          New SqlParameter("@IdTypeCotisation", typCotis.IdTypeCotisation), New SqlParameter("@NumeroVersion", numeroVersion))
      Return If(dRow Is Nothing, Nothing, New VersionListeCompta(dRow))
    End Function

  End Class

End Namespace
