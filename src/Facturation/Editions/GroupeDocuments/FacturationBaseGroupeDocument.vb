Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Facturation.Editions.GroupeDocuments

    ''' <summary>The documents of the billing module printed for one item of a mailing of a year.</summary>
    Public MustInherit Class FacturationBaseGroupeDocument(Of TEntity As BaseEntity)
        Inherits BaseOfficeGroupeDocument(Of TEntity)

        Protected Sub New(services As IServiceProvider, annee As Annee, comportementSuivi As SuiviBehaviour)
            MyBase.New(comportementSuivi)
            Me.Services = services
            Me.Annee = annee
        End Sub

        Public ReadOnly Property Services As IServiceProvider

        Public ReadOnly Property Annee As Annee

    End Class

End Namespace
