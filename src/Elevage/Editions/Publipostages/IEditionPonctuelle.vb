Imports GallaTor.Objets.Core

Namespace Elevage.Editions.Publipostages

    ''' <summary>A mailing whose items the user adds and removes one by one.</summary>
    Public Interface IEditionPonctuelle(Of T As BaseEntity)
        Sub AjouterElement(entity As T)
        Sub SupprimerElement(entity As T)
    End Interface

End Namespace
