' Drives one-off mailings for breeding, addressed to individual herds. Fixed properties tell the
' UI to default to breeders, accept only herd tiers and allow entering a tiers number.
' LoadEditions lists the visible models using the second catalogue flag. LoadPublipostage then
' puts the chosen model's mailing in the base worker. Ajouter and Supprimer change that mailing
' through its IEditionPonctuelle(Of Cheptel) view, so both need a mailing loaded first.
Imports GallaTor
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Core.Entities
Imports Lordaren.Core.UI
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Editions.Publipostages
Imports Lordaren.InterServices.Objets
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.UIWorkers
        Public NotInheritable Class EditionPonctuelleElevageUIWorker
                Inherits BasePublipostageUIWorker
                Implements IEditionPonctuelleUIWorker

                Public Sub New(ByVal services As IServiceProvider)
                        MyBase.New(services)
                End Sub

                ReadOnly Property ShowSuiviReponse As Boolean Implements IEditionPonctuelleUIWorker.ShowSuiviReponse
                        Get
                                Return True
                        End Get
                End Property

                ReadOnly Property TypeTiersDefaut As TypeTiersEnum Implements IEditionPonctuelleUIWorker.TypeTiersDefaut
                        Get
                                Return TypeTiersEnum.Eleveur
                        End Get
                End Property

                ReadOnly Property AllowedTiers As TiersFilterMode Implements IEditionPonctuelleUIWorker.AllowedTiers
                        Get
                                Return TiersFilterMode.SeulementTiersCheptel
                        End Get
                End Property

                ReadOnly Property NumTiersEnabled As Boolean Implements IEditionPonctuelleUIWorker.NumTiersEnabled
                        Get
                                Return True
                        End Get
                End Property

                Public ReadOnly Property Publipostage As IBasePublipostage Implements IEditionPonctuelleUIWorker.Publipostage
                        Get
                                Return MyBase.InternalPublipostage
                        End Get
                End Property

                Public ReadOnly Property Items As IEntityCollection Implements IEditionPonctuelleUIWorker.Items
                        Get
                                Return MyBase.InternalUntypedItems
                        End Get
                End Property

                Public Function LoadEditions(ByVal an As Annee, ByVal orga As Organisme) As Object Implements IEditionPonctuelleUIWorker.LoadEditions
                        ' On missing input, the method returns the ElevageModeleEdition Type
                        ' object instead of a collection. Callers of this Object-typed result must
                        ' check its runtime type before using it as a list.
                        If (an Is Nothing) Or (orga Is Nothing) Then Return GetType(ElevageModeleEdition)

                        ' This worker sets only the second of the four flags, which is what sets
                        ' its model list apart from the mass, reminder and response workers.
                        Dim liste As ElevageModeleEditionCollection = ElevageEditionsCatalogue.NewInstance().GetEditions(an, orga.IdOrganisme, False, True, False, False)
                        If (liste Is Nothing) Then Return GetType(ElevageModeleEdition)

                        Dim xQuery = From ed As ElevageModeleEdition In liste Where (ed.ShowInList) Order By ed.Titre
                        ' The same ShowInList filter and title sort as the other workers are
                        ' applied here. An empty match gives an empty collection, not the Type
                        ' object returned above.
                        If (xQuery Is Nothing) OrElse Not (xQuery.Any()) Then Return New ElevageModeleEditionCollection()
                        Return New ElevageModeleEditionCollection(xQuery)
                End Function

                Public Sub LoadPublipostage(ByVal modele As BaseModeleEdition, ByVal an As Annee) Implements IEditionPonctuelleUIWorker.LoadPublipostage
                        MyBase.InternalLoadPublipostage(modele, an)
                End Sub

                Public Sub ResetPublipostage() Implements IEditionPonctuelleUIWorker.ResetPublipostage
                        MyBase.InternalResetPublipostage()
                End Sub

                Public Overloads Sub Ajouter(ByVal entity As Tiers) Implements IEditionPonctuelleUIWorker.Ajouter
                        If (entity IsNot Nothing) Then
                                ' The picked tiers is turned into its herd by loading a Cheptel
                                ' from the tiers number. If no herd is found under that number,
                                ' nothing is added and no error is raised.
                                Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel(entity.NumeroTiers))
                                If (chept IsNot Nothing) Then CType(MyBase.InternalPublipostage, IEditionPonctuelle(Of Cheptel)).AjouterElement(chept)
                        End If
                End Sub

                Public Overloads Sub Supprimer(ByVal entity As Tiers) Implements IEditionPonctuelleUIWorker.Supprimer
                        If (entity IsNot Nothing) Then
                                ' Removal skips the lookup and uses the passed object itself. It
                                ' must therefore already be a Cheptel, or DirectCast throws
                                ' InvalidCastException.
                                Dim chept = DirectCast(entity, Cheptel)
                                CType(MyBase.InternalPublipostage, IEditionPonctuelle(Of Cheptel)).SupprimerElement(chept)
                        End If
                End Sub

                Public Sub SelectAll() Implements IEditionPonctuelleUIWorker.SelectAll
                        MyBase.InternalSelectAll()
                End Sub

                Public Sub SelectNone() Implements IEditionPonctuelleUIWorker.SelectNone
                        MyBase.InternalSelectNone()
                End Sub

        End Class

End Namespace
