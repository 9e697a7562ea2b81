' Drives reminder mailings for breeding. LoadEditions lists the visible models chosen by the third
' catalogue flag. LoadPublipostage makes the base worker hold the chosen model's mailing.
' RechercheRelance then fills that mailing through its IEditionRelance view. Unlike the mass and
' ponctual workers, Items exposes the base worker's reminder item list, so the grid shows the
' entries the reminder search produced.
Imports GallaTor
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Core.UI
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Editions.Publipostages
Imports Lordaren.InterServices.Objets

Namespace Elevage.UIWorkers
        Public NotInheritable Class EditionRelancesElevageUIWorker
                Inherits BasePublipostageUIWorker
                Implements IEditionRelancesUIWorker

                Public Sub New(ByVal services As IServiceProvider)
                        MyBase.New(services)
                End Sub

                Public ReadOnly Property Publipostage As IBasePublipostage Implements IEditionRelancesUIWorker.Publipostage
                        Get
                                Return MyBase.InternalPublipostage
                        End Get
                End Property

                Public ReadOnly Property Items As IEntityCollection Implements IEditionRelancesUIWorker.Items
                        Get
                                ' This is the reminder list, not the general untyped list used by
                                ' the other edition workers.
                                Return MyBase.InternalRelanceItems
                        End Get
                End Property

                Public Function LoadEditions(ByVal an As Annee, ByVal orga As Organisme) As Object Implements IEditionRelancesUIWorker.LoadEditions
                        ' On missing input, the ElevageModeleEdition Type object is returned in
                        ' place of a collection, as in the ponctual worker. Callers must check
                        ' what they received.
                        If (an Is Nothing) Or (orga Is Nothing) Then Return GetType(ElevageModeleEdition)

                        ' Only the third flag is set, so the catalogue returns reminder models.
                        Dim liste As ElevageModeleEditionCollection = ElevageEditionsCatalogue.NewInstance().GetEditions(an, orga.IdOrganisme, False, False, True, False)
                        If (liste Is Nothing) Then Return GetType(ElevageModeleEdition)

                        Dim xQuery = From ed As ElevageModeleEdition In liste Where (ed.ShowInList) Order By ed.Titre
                        ' An empty filter result gives an empty collection. Otherwise the visible
                        ' models are returned sorted by title.
                        If (xQuery Is Nothing) OrElse Not (xQuery.Any()) Then Return New ElevageModeleEditionCollection()
                        Return New ElevageModeleEditionCollection(xQuery)
                End Function

                Public Sub RechercheRelance(ByVal maxRecords As Integer, ByVal nbJoursDernierEnvoi As Integer) Implements IEditionRelancesUIWorker.RechercheRelance
                        ' Both limits pass through unchanged to the mailing, which decides how
                        ' they are applied. A mailing must be loaded and must implement
                        ' IEditionRelance, or the call throws.
                        CType(MyBase.InternalPublipostage, IEditionRelance).RechercheRelance(maxRecords, nbJoursDernierEnvoi)
                End Sub

                Public Sub LoadPublipostage(ByVal modele As BaseModeleEdition, ByVal an As Annee) Implements IEditionRelancesUIWorker.LoadPublipostage
                        MyBase.InternalLoadPublipostage(modele, an)
                End Sub

                Public Sub ResetPublipostage() Implements IEditionRelancesUIWorker.ResetPublipostage
                        MyBase.InternalResetPublipostage()
                End Sub

                Public Sub SelectAll() Implements IEditionRelancesUIWorker.SelectAll
                        MyBase.InternalSelectAll()
                End Sub

                Public Sub SelectNone() Implements IEditionRelancesUIWorker.SelectNone
                        MyBase.InternalSelectNone()
                End Sub

        End Class

End Namespace
