' Records and follows up answers to breeding mailings. LoadEditions lists the visible models
' chosen by the fourth catalogue flag. LoadPublipostage puts the chosen model's mailing in the
' base worker. EnregistreReponse and RechercheNonReponse act on that mailing through its
' ISuiviReponse view. Items exposes the base worker's list of entries still awaiting an answer,
' and Reedition hands a history view back to the base worker for a reprint.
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
        Public NotInheritable Class EnregistreReponsesElevageUIWorker
                Inherits BasePublipostageUIWorker
                Implements IEnregistreReponsesUIWorker

                Public Sub New(ByVal services As IServiceProvider)
                        MyBase.New(services)
                End Sub

                Public ReadOnly Property Publipostage As IBasePublipostage Implements IEnregistreReponsesUIWorker.Publipostage
                        Get
                                Return MyBase.InternalPublipostage
                        End Get
                End Property

                Public ReadOnly Property Items As IEntityCollection Implements IEnregistreReponsesUIWorker.Items
                        Get
                                ' This list holds entries awaiting an answer, not the general item
                                ' list.
                                Return MyBase.InternalAttenteReponseItems
                        End Get
                End Property

                Public Function LoadEditions(ByVal an As Annee, ByVal orga As Organisme) As Object Implements IEnregistreReponsesUIWorker.LoadEditions
                        ' On missing input, the ElevageModeleEdition Type object is returned in
                        ' place of a collection. Callers must check what they received.
                        If (an Is Nothing) Or (orga Is Nothing) Then Return GetType(ElevageModeleEdition)

                        ' Only the fourth flag is set, so the catalogue returns models whose
                        ' answers can be tracked.
                        Dim liste As ElevageModeleEditionCollection = ElevageEditionsCatalogue.NewInstance().GetEditions(an, orga.IdOrganisme, False, False, False, True)
                        If (liste Is Nothing) Then Return GetType(ElevageModeleEdition)

                        Dim xQuery = From ed As ElevageModeleEdition In liste Where (ed.ShowInList) Order By ed.Titre
                        ' An empty filter result gives an empty collection. Otherwise the visible
                        ' models are returned in title order.
                        If (xQuery Is Nothing) OrElse Not (xQuery.Any()) Then Return New ElevageModeleEditionCollection()
                        Return New ElevageModeleEditionCollection(xQuery)
                End Function

                Public Sub EnregistreReponse(ByVal codeReponse As String) Implements IEnregistreReponsesUIWorker.EnregistreReponse
                        ' The answer code goes to the loaded mailing unchanged. The mailing must
                        ' implement ISuiviReponse, and if no mailing is loaded the call throws.
                        CType(MyBase.InternalPublipostage, ISuiviReponse).EnregistreReponse(codeReponse)
                End Sub

                Public Sub RechercheNonReponse(ByVal dept As Departement) Implements IEnregistreReponsesUIWorker.RechercheNonReponse
                        ' The search for missing answers is limited by the given département and
                        ' runs on the same ISuiviReponse view as EnregistreReponse.
                        CType(MyBase.InternalPublipostage, ISuiviReponse).RechercheNonReponse(dept)
                End Sub

                Public Sub LoadPublipostage(ByVal modele As BaseModeleEdition, ByVal an As Annee) Implements IEnregistreReponsesUIWorker.LoadPublipostage
                        MyBase.InternalLoadPublipostage(modele, an)
                End Sub

                Public Sub ResetPublipostage() Implements IEnregistreReponsesUIWorker.ResetPublipostage
                        MyBase.InternalResetPublipostage()
                End Sub

                Public Sub Reedition(ByVal editView As IEditHistoView) Implements IEnregistreReponsesUIWorker.Reedition
                        ' The reprint uses whatever the given history view identifies, and the
                        ' base worker carries it out.
                        MyBase.InternalReedition(editView)
                End Sub

                Public Sub SelectAll() Implements IEnregistreReponsesUIWorker.SelectAll
                        MyBase.InternalSelectAll()
                End Sub

                Public Sub SelectNone() Implements IEnregistreReponsesUIWorker.SelectNone
                        MyBase.InternalSelectNone()
                End Sub

        End Class

End Namespace
