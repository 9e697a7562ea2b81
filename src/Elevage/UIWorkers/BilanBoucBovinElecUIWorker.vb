' Exposes a mailing of BilanBoucBovinElec entries to the UI through a typed interface. The
' constructor has the base worker load the mailing from a given type, paired with an Annee built
' from the current date. Every later member reads or changes that single base-held mailing. Adding
' and removing entries go through its IEditionPonctuelle view, while selection and the item list
' are handled by the base worker.
Imports System
Imports GallaTor
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Elevage.Editions.Publipostages


Namespace Elevage.UIWorkers
        Public Interface IBilanBoucBovinElecUIWorker
                Inherits IBasePublipostageUIWorker

                ReadOnly Property Publipostage As BasePublipostage(Of BilanBoucBovinElec)

                Sub Ajouter(ByVal entity As BilanBoucBovinElec)

                Sub Supprimer(ByVal entity As BilanBoucBovinElec)

                Sub SelectAll()

                Sub SelectNone()

        End Interface

        Public NotInheritable Class BilanBoucBovinElecUIWorker
                Inherits BasePublipostageUIWorker
                Implements IBilanBoucBovinElecUIWorker

                Public Sub New(ByVal services As IServiceProvider, ByVal listeBoublesElecPublipostageType As Type)
                        MyBase.New(services)

                        ' This check runs after the base constructor, so a null type fails here
                        ' before any load is tried.
                        ArgumentNullException.ThrowIfNull(listeBoublesElecPublipostageType, NameOf(listeBoublesElecPublipostageType))

                        ' The year comes from the clock at construction time, so a worker created
                        ' just before a year change keeps the old year.
                        MyBase.InternalLoadPublipostage(listeBoublesElecPublipostageType, New Annee(Date.Now))
                End Sub

                Public Overloads ReadOnly Property Publipostage As BasePublipostage(Of BilanBoucBovinElec) Implements IBilanBoucBovinElecUIWorker.Publipostage
                        Get
                                ' CType throws InvalidCastException if the loaded mailing is not a
                                ' BasePublipostage(Of BilanBoucBovinElec), for example when the
                                ' constructor was given a type built for another entity.
                                Return CType(MyBase.InternalPublipostage, BasePublipostage(Of BilanBoucBovinElec))
                        End Get
                End Property

                Public Overloads ReadOnly Property Items As GallaTor.Objets.Core.IEntityCollection Implements IBilanBoucBovinElecUIWorker.Items
                        Get
                                Return MyBase.InternalUntypedItems
                        End Get
                End Property

                Public Overloads Sub Ajouter(ByVal entity As BilanBoucBovinElec) Implements IBilanBoucBovinElecUIWorker.Ajouter
                        ' A null entity is silently ignored. A non-null one needs the loaded
                        ' mailing to implement IEditionPonctuelle(Of BilanBoucBovinElec), or the
                        ' cast throws.
                        If (entity IsNot Nothing) Then CType(MyBase.InternalPublipostage, IEditionPonctuelle(Of BilanBoucBovinElec)).AjouterElement(entity)
                End Sub

                Public Overloads Sub Supprimer(ByVal entity As BilanBoucBovinElec) Implements IBilanBoucBovinElecUIWorker.Supprimer
                        ' This follows the same null rule and cast requirement as Ajouter.
                        If (entity IsNot Nothing) Then CType(MyBase.InternalPublipostage, IEditionPonctuelle(Of BilanBoucBovinElec)).SupprimerElement(entity)
                End Sub

                Public Overloads Sub SelectAll() Implements IBilanBoucBovinElecUIWorker.SelectAll
                        MyBase.InternalSelectAll()
                End Sub

                Public Overloads Sub SelectNone() Implements IBilanBoucBovinElecUIWorker.SelectNone
                        MyBase.InternalSelectNone()
                End Sub

        End Class

End Namespace
