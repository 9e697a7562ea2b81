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

  End Class

End Namespace
