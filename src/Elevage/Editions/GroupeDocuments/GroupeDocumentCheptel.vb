Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions.Publipostages
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.GroupeDocuments

	''' <summary>
	''' Documents printed for a herd of a mailing; each print is recorded as an edition history of the
	''' herd (linked to it) for the template, its organisme and the year.
	''' </summary>
	Public MustInherit Class GroupeDocumentCheptel(Of TEntity As Cheptel)
		Inherits ElevageBaseGroupeDocument(Of TEntity)

		Private _Modele As ElevageModeleEdition

		Protected Sub New(annee As Annee, comportementSuivi As SuiviBehaviour)
			MyBase.New(annee, comportementSuivi)
		End Sub

		''' <summary>The template of CodeModele, read from the catalogue.</summary>
		Private ReadOnly Property Modele As ElevageModeleEdition
			Get
				If _Modele Is Nothing OrElse _Modele.Id <> CodeModele Then _Modele = ElevageEditionsCatalogue.NewInstance().GetEdition(CodeModele)
				Return _Modele
			End Get
		End Property

		Public Overrides ReadOnly Property Annees As AnneeCollection
			Get
				Return Modele.Annees
			End Get
		End Property

		Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
			Get
				Return Modele.TypeDocument
			End Get
		End Property

		Public Overrides ReadOnly Property CodeOrganisme As String
			Get
				Return Modele.CodeOrganisme
			End Get
		End Property

		Protected Overrides Function CreateEdition(entity As TEntity, mode As ModeEdition) As IEditHisto
			Dim edit As New EditHistoElevage()
			Dim numero As Integer
			Integer.TryParse(entity.NumeroCheptel.Numero, numero)
			edit.Tiers = entity
			edit.Annee = Annee
			edit.CodeOrganisme = CodeOrganisme
			edit.CodeModele = CodeModele
			edit.TypeEdition = mode
			edit.ExternalLink = New EditLinkedObjectElevage(numero, LinkedObject.Cheptel)
			edit.AddSuivi(New EditHistoSuiviElevage() With {.DateHeureEdition = Date.Now, .SuiviReponse = (ComportementSuivi = SuiviBehaviour.SuiviReponse)})
			Return edit
		End Function

		Protected Overrides Function LoadEntity(edit As IEditHisto) As TEntity
			Return TryCast(CType(edit, EditHistoElevage).LinkedCheptel, TEntity)
		End Function

	End Class

	''' <summary>The check list of a herd's N98 tag stock, to return: each print awaits a reply.</summary>
	Public NotInheritable Class GroupeDocumentListeVerifN98
		Inherits GroupeDocumentCheptel(Of Cheptel)

		Public Sub New(annee As Annee)
			MyBase.New(annee, SuiviBehaviour.SuiviReponse)
		End Sub

		''' <summary>Prints the list; nothing for a herd without N98 stock.</summary>
		Protected Overrides Function ImprimerDocuments(entity As Cheptel) As Boolean
			If entity.StockN98Disponible.Count = 0 Then Return False
			Call New Etats.ListeStockN98(entity, String.Empty).Print()
			Return True
		End Function

	End Class

End Namespace
