Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions.GroupeDocuments

Namespace Facturation.Editions.Publipostages

    ''' <summary>A mailing of the billing module for a year, offered through the edition interfaces given.</summary>
    Public MustInherit Class FacturationBasePublipostage(Of TEntity As BaseEntity)
        Inherits BasePublipostage(Of TEntity)

        Protected Sub New(services As IServiceProvider, annee As Annee, ParamArray interfacesEdition As Type())
            MyBase.New(services, annee)
            Me.InterfacesEdition = interfacesEdition
        End Sub

        ''' <summary>The edition interfaces (mass, levy mass ...) through which screens use the mailing.</summary>
        Public ReadOnly Property InterfacesEdition As Type()

    End Class

    ''' <summary>A billing mailing that prints one group of documents.</summary>
    Public MustInherit Class FacturationBaseMonoGroupPublipostage(Of TEntity As BaseEntity)
        Inherits FacturationBasePublipostage(Of TEntity)

        Protected Sub New(uniqueGroup As FacturationBaseGroupeDocument(Of TEntity), ParamArray interfacesEdition As Type())
            MyBase.New(uniqueGroup.Services, uniqueGroup.Annee, interfacesEdition)
            GroupesDocuments.Add(uniqueGroup)
        End Sub

    End Class

    ''' <summary>Marks a mailing of the yearly livestock levies.</summary>
    Public Interface IEditionMasseCotisationElevage
    End Interface

End Namespace
