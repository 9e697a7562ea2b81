' Serves the edition-history screen for the livestock domain: it exposes the base class's mailing
' object and fixed third-party settings, and forwards loading, resetting and reprinting to the
' inherited Internal methods. The methods that need the year or a save cast the shared
' BaseEditHistoView to EditHistoViewElevage, so any other view type fails with an
' InvalidCastException. RechercheEditions loads one tiers' past editions and returns them newest
' first.
Imports GallaTor.Core
Imports GallaTor.Extensions
Imports Lordaren.Core.UI
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Editions
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.UI.Core

Namespace Elevage.UIWorkers
    Public NotInheritable Class HistoriqueEditionsElevageUIWorker
        Inherits BasePublipostageUIWorker
        Implements IHistoriqueEditionsUIWorker

#Region "Constructeur"

        Public Sub New(services As IServiceProvider)
            MyBase.New(services)
        End Sub

#End Region

#Region "Implémentations"

        Public ReadOnly Property Publipostage As IBasePublipostage Implements IHistoriqueEditionsUIWorker.Publipostage
            Get
                Return MyBase.InternalPublipostage
            End Get
        End Property

        Public ReadOnly Property TypeTiersDefaut As TypeTiersEnum Implements IHistoriqueEditionsUIWorker.TypeTiersDefaut
            Get
                Return TypeTiersEnum.SurExploitationPrincipale
            End Get
        End Property

        Public ReadOnly Property AllowedTiers As TiersFilterMode Implements IHistoriqueEditionsUIWorker.AllowedTiers
            Get
                Return TiersFilterMode.SurExploitationPrincipale
            End Get
        End Property

        Public ReadOnly Property NumTiersEnabled As Boolean Implements IHistoriqueEditionsUIWorker.NumTiersEnabled
            Get
                Return True
            End Get
        End Property

#Region "Publipostage"

        Public Sub LoadPublipostage(editView As BaseEditHistoView) Implements IHistoriqueEditionsUIWorker.LoadPublipostage
            ArgumentNullException.ThrowIfNull(editView, NameOf(editView))

            ' Only the livestock view carries the year, so the cast throws for any other
            ' BaseEditHistoView. The null check above runs first, so a null argument raises
            ' ArgumentNullException rather than a null reference error.
            MyBase.InternalLoadPublipostage(editView.Modele, CType(editView, EditHistoViewElevage).Annee)
        End Sub

        Public Sub ResetPublipostage() Implements IHistoriqueEditionsUIWorker.ResetPublipostage
            MyBase.InternalResetPublipostage()
        End Sub

#End Region

        Public Sub Reedition(editView As BaseEditHistoView) Implements IHistoriqueEditionsUIWorker.Reedition
            MyBase.InternalReedition(editView)
        End Sub

        Public Function UpdateEdition(editView As BaseEditHistoView) As Boolean Implements IHistoriqueEditionsUIWorker.UpdateEdition
            ArgumentNullException.ThrowIfNull(editView, NameOf(editView))

            ' Saving is handed to the livestock view itself, and its Boolean result is returned
            ' unchanged.
            Return CType(editView, EditHistoViewElevage).SaveToDatabase
        End Function

        Public Function RechercheEditions(ti As Tiers) As Object Implements IHistoriqueEditionsUIWorker.RechercheEditions
            Dim cEds As Editions.EditHistoViewElevageCollection = Editions.EditHistoViewElevageCollection.Load(ti)

            ' A missing or empty result still gives a new empty collection, so callers always
            ' receive an object rather than Nothing.
            If (cEds Is Nothing) OrElse (cEds.Count = 0) Then
                Return EditHistoViewElevageCollection.NewInstance()
            Else
                ' Sorted on DateHeureEdition in descending order so that the most recent edition
                ' comes first.
                Return EditHistoViewElevageCollection.NewInstance(cEds.OrderByDescending(Of DateTime)(Function(ed) ed.DateHeureEdition))
            End If
        End Function

#End Region

    End Class
End Namespace
