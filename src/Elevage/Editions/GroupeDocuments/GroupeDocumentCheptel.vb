Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions.Publipostages
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques

Namespace Elevage.Editions.GroupeDocuments

	''' <summary>
	''' Documents printed for a herd of a mailing; each print is recorded as an edition history of the
	''' herd (linked to it) for the template, its organisme and the year.
	''' </summary>
	Public MustInherit Class GroupeDocumentCheptel(Of TEntity As Cheptel)
		Inherits ElevageBaseGroupeDocument(Of TEntity)

		Private _Modele As ElevageModeleEdition

		Protected Sub New(services As IServiceProvider, annee As Annee, comportementSuivi As SuiviBehaviour)
			MyBase.New(annee, comportementSuivi)
			Me.Services = services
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

		Protected ReadOnly Property Services As IServiceProvider

	End Class

	''' <summary>The check list of a herd's N98 tag stock, to return: each print awaits a reply.</summary>
	Public NotInheritable Class GroupeDocumentListeVerifN98
		Inherits GroupeDocumentCheptel(Of Cheptel)

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(services, annee, SuiviBehaviour.SuiviReponse)
		End Sub

		''' <summary>Prints the list; nothing for a herd without N98 stock.</summary>
		Protected Overrides Function ImprimerDocuments(entity As Cheptel) As Boolean
			Return New Documents.DocListeVerifN98FromCheptel(1).Print({entity}) > 0
		End Function

	End Class

	''' <summary>The detail of the electronic tags of a bilan (template BilanBoucBovinElec), recorded without reply.</summary>
	Public NotInheritable Class GroupeDocumentBilanBoucBovinElec
		Inherits GroupeDocumentCheptel(Of BilanBoucBovinElec)

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(services, annee, SuiviBehaviour.Historique)
			CodeModele = IdPublipostage.BilanBoucBovinElec
		End Sub

		Protected Overrides Function ImprimerDocuments(entity As BilanBoucBovinElec) As Boolean
			Return New Documents.DocDetailBoucleElecBilan(Services, 1).Print({entity}).Count > 0
		End Function

		''' <summary>A bilan is computed over a period: its history does not give it back.</summary>
		Protected Overrides Function LoadEntity(edit As IEditHisto) As BilanBoucBovinElec
			Throw New NotSupportedException("Un bilan des boucles électroniques ne se réédite pas depuis l'historique.")
		End Function

	End Class

End Namespace
