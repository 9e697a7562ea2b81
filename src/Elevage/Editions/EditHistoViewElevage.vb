Imports Microsoft.Data.SqlClient
Imports System.Data
Imports GallaTor.Extensions
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Lordaren.Data
Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core

Namespace Elevage.Editions

    ''' <summary>
    ''' Combines one historised document with one of its ranks. Saving and reading details go
    ''' through the parent document.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoViewElevage
        Inherits GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHistoView

#Region " Constructeurs "

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="EditHistoViewElevage"/>
        ''' </summary>
        Public Sub New(editHisto As EditHistoElevage, rang As Byte)
            ' Appel du constructeur de la superclasse
            MyBase.New(editHisto, rang)
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref=" EditHistoViewElevage "/> à partir d'une ligne de données
        ''' </summary>
        ''' <param name="dRow">La ligne de données contenant les informations de l'historique de suivi Elevage</param>
        ''' <param name="rowPosition">La position de l'enregistrement dans le <see cref="DataTable"/>,
        ''' --> à utiliser si la source de données a été chargée par une requête exécutée en "paging"</param>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            ' Appel du constructeur de la superclasse
            MyBase.New(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref=" EditHistoViewElevage "/> à partir d'une autre instance de l'objet <see cref="SerializationInfo"/>
        ''' </summary>
        ''' <param name="info">L'objet <see cref="SerializationInfo"/> contenant les informations de l'historique de suivi Elevage</param>
        ''' <param name="context">Le contexte de sérialisation</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Appel du constructeur de la superclasse
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeurs

#Region " Propriétés "

        ''' <summary>
        ''' Third-party details come from the parent document, not from the view's own row.
        ''' </summary>
        Public Overrides ReadOnly Property DenominationTiers As String
            Get
                Return EditHisto.DenominationTiers
            End Get
        End Property

        Public Overrides ReadOnly Property DenominationCourteTiers As String
            Get
                Return EditHisto.DenominationCourteTiers
            End Get
        End Property

        Public Overrides ReadOnly Property CommuneTiers As String
            Get
                Return EditHisto.CommuneTiers
            End Get
        End Property

        Public Overrides ReadOnly Property IdentifiantTiers As String
            Get
                Return EditHisto.IdentifiantTiers
            End Get
        End Property

#End Region ' Propriétés

#Region " Méthodes "

        ''' <inheritdoc/>
        ''' <remarks>
        ''' Implémente la sérialisation personnalisée du type <see cref="EditHistoViewElevage"/>
        ''' </remarks>
        <System.Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Appel de l'implémentation de la classe de base qui sérialise les propriétés dérivées du type actuellement instancié
            MyBase.GetObjectData(info, context)
        End Sub

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(Id, Rang)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' A view has no storage of its own. Its save succeeds or fails with the parent document,
        ''' reported as a result of 1 or -1.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' La sauvegarde des informations de l'entité est identique à celle de l'entité parente
            If Not EditHisto.SaveToDatabase() Then Return ProcessEntityWithUpdateResults(New QueryResult(-1))

            Return ProcessEntityWithUpdateResults(New QueryResult(1))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ' Vérification des arguments
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            ' The entire parent document is loaded from IDEditHisto. If it cannot be loaded, an
            ' exception is thrown rather than leaving a view without a parent.
            Dim editHistoElevage As EditHistoElevage = EditHistoElevage.Load(CType(dRow.Item("IDEditHisto"), Integer))
            If editHistoElevage Is Nothing Then
                Throw New InvalidOperationException($"L'initialisation de l'objet <{NameOf(EditHistoViewElevage)}> à partir de la base de données a échouée car il n'a pas été possible de charger correctement l'objet <{NameOf(EditHistoElevage)}> sous-jacent.")
            Else
                ' The rank column must hold a value from 0 to 255, otherwise CByte throws.
                CreateView(editHistoElevage, CByte(dRow.Item("Rang")))
            End If
        End Sub

        ''' <summary>
        ''' Only the latest rank may be deleted. Calling Delete again on a view already deleted
        ''' returns True without doing anything more.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' Il est possible uniquement de supprimer le dernier rang de l'édition
            If DataState = DataState.Deleted Then Return True
            ' Deleting an earlier rank would leave later follow-ups pointing to a missing
            ' predecessor. It is therefore refused with a message, and nothing is changed.
            If Not EstDernierRang Then
                GallaTor.UI.Core.UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "La suppression de cette édition est impossible car elle n'est pas la dernière en date.")
                Return False

            ElseIf EditHisto.Suivis.Count = 1 And Rang = 0 Then
                ' Si c'est le dernier rang par rapport aux historique, alors on supprime l'entité
                If Not EditHisto.Delete() Then Return False

            Else
                ' The rank is captured once so the cancellation and the deletion both target the
                ' same follow-up. Suivis is indexed by rank minus one, so rank 2 is Suivis(1).
                Dim curRang As Byte = Rang

                ' La suppression d'une édition implique d'annuler toutes les relances qui ont été posée pour le rang à supprimer
                ' --> Il est de même impossible de supprimer un rang antérieur à une autre édition
                If EditHisto.ExternalLink.TypeObjet = LinkedObject.Facture Then
                    ' Invoices use their own reminder cancellation. It must run before
                    ' DeleteSuivi, while the follow-up entry still exists.
                    EditHisto.Suivis(curRang - 1).AnnulerRelanceReponseEditionSuivie()
                Else
                    EditHisto.Suivis(curRang - 1).AnnulerRelanceReponseEdition()
                End If

                ' Le rang de suivi est initialisé à vide
                If Not EditHisto.DeleteSuivi(curRang) Then Return False
            End If

            ' Suppression de la vue
            Return MyBase.Delete()
        End Function

#End Region ' Méthodes        

#Region "Implémentation IBaseEntiteMetier"

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Combines the document Id with the rank, so two ranks of the same document get
                ' distinct identities.
                Return "{0} - Rang:{1}".ToFormatInvariant(Id, Rang.ToNumberString())
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Vue Edition historisée"
            End Get
        End Property

#End Region

#Region " Implémentation des propriétés spécifiques "

        ''' <summary>
        ''' This cast throws if the underlying document is not an EditHistoElevage. Both
        ''' construction paths in this class supply one.
        ''' </summary>
        Public ReadOnly Property EditHisto As EditHistoElevage
            Get
                Return CType(InternalEditHisto, EditHistoElevage)
            End Get
        End Property

        Public ReadOnly Property Tiers As Lordaren.InterServices.Objets.Tiers
            Get
                Return EditHisto.Tiers
            End Get
        End Property

        Public ReadOnly Property Annee As GallaTor.Objets.References.Annee
            Get
                Return EditHisto.Annee
            End Get
        End Property

        Public ReadOnly Property AnneeNotation4Chiffes As String
            Get
                ' This reads through EditHisto.Annee, so the parent's year must be loaded.
                Return EditHisto.Annee.Notation4Chiffres
            End Get
        End Property

        Public ReadOnly Property CodeOrganisme As String
            Get
                Return EditHisto.CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Organisme As InterServices.Objets.Organisme
            Get
                Return EditHisto.Organisme
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomCourt As String
            Get
                Return EditHisto.LibelleOrganismeNomCourt
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomLong As String
            Get
                Return EditHisto.LibelleOrganismeNomLong
            End Get
        End Property

        Public ReadOnly Property ExternalLink As EditLinkedObjectElevage
            Get
                ' Narrows the base link to the livestock-specific type. Properties such as
                ' TypeObjet are read from it during deletion.
                Return CType(MyBase.ExternalLink, EditLinkedObjectElevage)
            End Get
        End Property

        Public ReadOnly Property LinkedFacture As Facturation.Objets.Facture
            Get
                Return EditHisto.LinkedFacture
            End Get
        End Property

        Public ReadOnly Property LinkedCommande As Facturation.Objets.Commande
            Get
                Return EditHisto.LinkedCommande
            End Get
        End Property

        Public ReadOnly Property Modele As ElevageModeleEdition
            Get
                Return EditHisto.Modele
            End Get
        End Property

#End Region ' Implémentation des propriétés spécifiques

#Region " Méthodes de classe "

        ''' <summary>
        ''' This view is keyed by IdEditHisto, whereas follow-ups are read by CdEditHisto.
        ''' </summary>
        Private Shared Function ReadData(idEditHisto As Integer, rang As Byte) As DataRow
            Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_V_EDI_HISTO",
                {
                    New SqlParameter("@IdEditHisto", idEditHisto),
                    New SqlParameter("@Rang", rang)
                })
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches. Otherwise the view loads its parent document, which
        ''' throws if that document cannot be read.
        ''' </summary>
        Public Overloads Shared Function Load(idEditHisto As Integer, rang As Byte) As EditHistoViewElevage
            Dim drEditHistoView As DataRow = ReadData(idEditHisto, rang)
            If drEditHistoView IsNot Nothing Then
                Return New EditHistoViewElevage(drEditHistoView, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region ' Méthodes de classe

    End Class

End Namespace
