' Generic base over a single document group whose constructor passes that group to
' FacturationBaseMonoGroupPublipostage along with the IEditionMasseElevage interface type, so
' subclasses supply only the group.
Imports Lordaren.Facturation.Editions.GroupeDocuments

Namespace Facturation.Editions.Publipostages
  Public MustInherit Class ElevageFacturationBaseMonoGroupPublipostage(Of TEntity As GallaTor.Objets.Core.DataEntity)
    Inherits FacturationBaseMonoGroupPublipostage(Of TEntity)

    Protected Sub New(uniqueGroup As FacturationBaseGroupeDocument(Of TEntity))
      MyBase.New(uniqueGroup, GetType(Elevage.Editions.IEditionMasseElevage))
    End Sub
  End Class
End Namespace
