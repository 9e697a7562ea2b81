Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Elevage.Editions

    ''' <summary>An edition template of the livestock module: its document, organisme and years.</summary>
    Public Interface IElevageCapaciteEdition
        Inherits ICapaciteEdition
        ReadOnly Property TypeDocument As TypeDocEdit
        ReadOnly Property CodeOrganisme As String
        ReadOnly Property Annees As AnneeCollection
    End Interface

    ''' <summary>A group of livestock documents: the year edited and the template.</summary>
    Public Interface IElevageCapaciteGroupeDocument
        ReadOnly Property Annee As Annee
        ReadOnly Property EdeEditionId As IdPublipostage
    End Interface

    ''' <summary>A mailing that searches the herds of a mass edition.</summary>
    Public Interface IEditionMasseElevage
        Sub RechercheEditMasse(iMaxElements As Integer, departement As Departement, bElevHcp As Boolean, bElevCpl As Boolean, bElevCpv As Boolean, bElevCplv As Boolean)
    End Interface

End Namespace
