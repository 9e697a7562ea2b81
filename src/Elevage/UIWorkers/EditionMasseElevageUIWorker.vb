' Drives mass mailings for breeding through the UI. LoadEditions lists the catalogue's visible
' edition models for a year and organisme. The chosen model is then passed to LoadPublipostage,
' which makes the base worker hold the mailing. RechercherMasse fills that mailing through its
' IEditionMasseElevage view, and selection plus the item list come from the base worker. So the
' order is: list the editions, load one, search, then select. Searching before a mailing is loaded
' has nothing to cast.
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
        Public NotInheritable Class EditionMasseElevageUIWorker
                Inherits BasePublipostageUIWorker
                Implements IEditionMasseUIWorker

                Public Sub New(ByVal services As IServiceProvider)
                        MyBase.New(services)
                End Sub

                ReadOnly Property ShowSuiviReponse As Boolean Implements IEditionMasseUIWorker.ShowSuiviReponse
                        Get
                                Return True
                        End Get
                End Property

                ReadOnly Property ShowTypeElevageBovinPanel As Boolean Implements IEditionMasseUIWorker.ShowTypeElevageBovinPanel
                        Get
                                Return True
                        End Get
                End Property

                Public ReadOnly Property Publipostage As IBasePublipostage Implements IEditionMasseUIWorker.Publipostage
                        Get
                                Return MyBase.InternalPublipostage
                        End Get
                End Property

                Public ReadOnly Property Items As IEntityCollection Implements IEditionMasseUIWorker.Items
                        Get
                                Return MyBase.InternalUntypedItems
                        End Get
                End Property

                Public Function LoadEditions(ByVal an As Annee, ByVal orga As Organisme) As IEnumerable(Of BaseModeleEdition) Implements IEditionMasseUIWorker.LoadEditions
                        ' With no year or no organisme, the method returns Nothing rather than an
                        ' empty list. Callers must therefore handle both outcomes.
                        If (an Is Nothing) Or (orga Is Nothing) Then Return Nothing

                        ' Of the catalogue's four boolean flags, this worker sets only the first.
                        ' The ponctual, reminder and response workers each set a different one of
                        ' the four.
                        Dim liste As ElevageModeleEditionCollection = ElevageEditionsCatalogue.NewInstance().GetEditions(an, orga.IdOrganisme, True, False, False, False)
                        If (liste Is Nothing) Then Return Nothing

                        ' Only models with ShowInList are kept, sorted by title. For example,
                        ' three models of which one is hidden give two models in title order.
                        Dim xQuery = From ed As ElevageModeleEdition In liste Where (ed.ShowInList) Order By ed.Titre
                        ' When nothing passes the filter, an empty collection is returned, unlike
                        ' the Nothing returned for missing input.
                        If (xQuery Is Nothing) OrElse Not (xQuery.Any()) Then Return New ElevageModeleEditionCollection()
                        Return New ElevageModeleEditionCollection(xQuery)
                End Function

                Public Sub LoadPublipostage(ByVal modele As BaseModeleEdition, ByVal an As Annee) Implements IEditionMasseUIWorker.LoadPublipostage
                        MyBase.InternalLoadPublipostage(modele, an)
                End Sub

                Public Sub ResetPublipostage() Implements IEditionMasseUIWorker.ResetPublipostage
                        MyBase.InternalResetPublipostage()
                End Sub

                ''' <summary>
                ''' The held mailing must implement IEditionMasseElevage. If no mailing has been
                ''' loaded, CType yields Nothing and the call throws NullReferenceException.
                ''' </summary>
                Public Sub RechercherMasse(ByVal iMaxElements As Integer, ByVal departement As Departement, ByVal bElevHcp As Boolean, ByVal bElevCpl As Boolean, ByVal bElevCpv As Boolean, ByVal bElevCplv As Boolean) Implements IEditionMasseUIWorker.RechercherMasse
                        CType(MyBase.InternalPublipostage, IEditionMasseElevage).RechercheEditMasse(iMaxElements, departement, bElevHcp, bElevCpl, bElevCpv, bElevCplv)
                End Sub

                Public Sub SelectAll() Implements IEditionMasseUIWorker.SelectAll
                        MyBase.InternalSelectAll()
                End Sub

                Public Sub SelectNone() Implements IEditionMasseUIWorker.SelectNone
                        MyBase.InternalSelectNone()
                End Sub

        End Class

End Namespace
