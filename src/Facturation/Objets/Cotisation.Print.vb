Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  Partial Public Class Cotisation

    ''' <summary>La facture de la cotisation, ou Nothing si elle n'est pas facturée.</summary>
    Public ReadOnly Property Facture As Facture
      Get
        Dim coll As FactureCollection = FactureCollection.Load("ede.sp_getcol_FAC_FACTURE_Cotisation", New SqlParameter("@IdCotisation", DatabasePrimaryKeyValue))
        Return coll.FirstOrDefault()
      End Get
    End Property

    ''' <summary>La cotisation d'identifiant donné, ou Nothing.</summary>
    Friend Shared Function LoadId(idCotisation As Integer) As Cotisation
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_COTISATION_Id",
          New SqlParameter("@IdCotisation", idCotisation))
      Return If(dRow Is Nothing, Nothing, New Cotisation(dRow, 1))
    End Function

  End Class

End Namespace
