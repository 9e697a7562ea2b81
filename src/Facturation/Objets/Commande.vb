Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Commande d'un tiers (ede.COM_COMMANDE).</summary>
  Public Class Commande

    ''' <summary>
    ''' CInt and CDate throw on DBNull, so the procedure must return IdCommande and DtCommande
    ''' filled; the tiers identifier joins the CdPays and NumeroTiers columns.
    ''' </summary>
    Private Sub New(dRow As DataRow)
      IdCommande = CInt(dRow("IdCommande"))
      NumeroTiers = New IdentifiantCheptel(dRow("CdPays").ToString(), dRow("NumeroTiers").ToString())
      DateCommande = CDate(dRow("DtCommande"))
    End Sub

    Public ReadOnly Property IdCommande As Integer
    Public ReadOnly Property NumeroTiers As IdentifiantCheptel
    Public ReadOnly Property DateCommande As Date

    ''' <summary>La commande, ou Nothing.</summary>
    Public Shared Function Load(idCommande As Int32) As Commande
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COM_COMMANDE_Id", New SqlParameter("@IdCommande", idCommande))
      ' No row for the identifier gives Nothing, so callers test the result before reading its
      ' properties.
      Return If(dRow Is Nothing, Nothing, New Commande(dRow))
    End Function

  End Class

End Namespace
