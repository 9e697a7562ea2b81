' Base for document groups tied to a year. It holds the required Annee, exposes the model code as
' an IdPublipostage, and leaves the list of years, the document type and the organisation code to
' subclasses. Its reminder step updates an edition's follow-up history in place.
#Region " Imports "

Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

#End Region

Namespace Elevage.Editions.GroupeDocuments
	Public MustInherit Class ElevageBaseGroupeDocument(Of TEntity As BaseEntity)
		Inherits BaseOfficeGroupeDocument(Of TEntity)
		Implements IElevageCapaciteGroupeDocument

#Region " Fields "

		Private _Annee As Annee

#End Region

#Region " Constructeur "

		Protected Sub New(annee As Annee, comportementSuivi As SuiviBehaviour)
			MyBase.New(comportementSuivi)
			' The check can only come after MyBase.New, which must be the first statement.
			ArgumentNullException.ThrowIfNull(annee, "annee")
			Me._Annee = annee
		End Sub

#End Region

#Region " Protected Methods "

		''' <summary>
		''' Closes the latest follow-up as answered with code RE and appends a new follow-up for the
		''' reminder, giving both the same timestamp. It needs at least one existing follow-up,
		''' because the last one is read at index Count - 1. Rang is the count before the add, so
		''' with two follow-ups the new one gets 2. The same edit object is returned.
		''' </summary>
		Protected Overrides Function CreateEditionRelance(edit As IEditHisto, suiviReponse As Boolean) As IEditHisto
			ArgumentNullException.ThrowIfNull(edit, "edit")

			Dim dateNow As DateTime = DateTime.Now
			Dim suivEditOrigine As IEditHistoSuivi =
					CType(edit.Suivis(edit.Suivis.Count - 1), IEditHistoSuivi)

			' S'occuper du suivi Origine.
			' mettre une date de réponse et la valeur True pour SuiviBool.
			suivEditOrigine.DateReponse = dateNow
			suivEditOrigine.CodeReponse = "RE"
			suivEditOrigine.SuiviReponse = True

			' S'occuper du suivi de la Relance.
			' Créer le EditHistoSuivi
			Dim suivEditRelance As New EditHistoSuiviElevage()
			suivEditRelance.CodeEditHisto = edit.Id
			suivEditRelance.DateHeureEdition = dateNow
			suivEditRelance.Rang = CType(edit.Suivis.Count, Byte)
			suivEditRelance.SuiviReponse = suiviReponse
			suivEditRelance.CodeReponse = String.Empty
			suivEditRelance.DateReponse = Date.MinValue

			' Ajouter à la collection
			edit.AddSuivi(suivEditRelance)

			Return edit
		End Function

#End Region

		Public ReadOnly Property Annee As Annee Implements IElevageCapaciteGroupeDocument.Annee
			Get
				Return Me._Annee
			End Get
		End Property

		Public ReadOnly Property EdeEditionId As IdPublipostage Implements IElevageCapaciteGroupeDocument.EdeEditionId
			Get
				Return CType(MyBase.CodeModele, IdPublipostage)
			End Get
		End Property

		''' <summary>
		'''   Retourne la liste des années possibles.
		''' </summary>
		Public MustOverride ReadOnly Property Annees As AnneeCollection

		Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit

		Public MustOverride ReadOnly Property CodeOrganisme As String
	End Class
End Namespace
