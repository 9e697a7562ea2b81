' Generic base whose constructor passes the service provider and year to
' FacturationBasePublipostage, along with the IEditionMasseElevage and
' IEditionMasseCotisationElevage interface types.
Namespace Facturation.Editions.Publipostages
  Public MustInherit Class ElevageFacturationBasePublipostage(Of TEntity As GallaTor.Objets.Core.DataEntity)
    Inherits FacturationBasePublipostage(Of TEntity)

    Protected Sub New(services As IServiceProvider, annee As GallaTor.Objets.References.Annee)
      MyBase.New(services, annee, GetType(Elevage.Editions.IEditionMasseElevage), GetType(IEditionMasseCotisationElevage))
    End Sub
  End Class
End Namespace
