Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions.GroupeDocuments
Imports Lordaren.Elevage.Objets.Statistiques

Namespace Elevage.Editions.Publipostages

	''' <summary>Mailing of the electronic tag bilans of herds (template BilanBoucBovinElec), added one by one.</summary>
	Public NotInheritable Class PublipostageBilanBoucBovinElec
		Inherits BasePublipostage(Of BilanBoucBovinElec)
		Implements IEditionPonctuelle(Of BilanBoucBovinElec)

		''' <summary>
		''' The base constructor runs first. Only then is the one document group for this template
		''' added, so the mailing has a layout to print its bilans with.
		''' </summary>
		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(services, annee)
			GroupesDocuments.Add(New GroupeDocumentBilanBoucBovinElec(services, annee))
		End Sub

		Public Sub AjouterElement(entity As BilanBoucBovinElec) Implements IEditionPonctuelle(Of BilanBoucBovinElec).AjouterElement
			' The duplicate check uses the equality that Items applies to BilanBoucBovinElec.
			' Adding the same bilan twice leaves a single entry.
			If Not Items.Contains(entity) Then Items.Add(entity)
		End Sub

		Public Sub SupprimerElement(entity As BilanBoucBovinElec) Implements IEditionPonctuelle(Of BilanBoucBovinElec).SupprimerElement
			' Removal uses the same equality as AjouterElement. A bilan that is not in the list
			' leaves Items unchanged.
			Items.Remove(entity)
		End Sub

	End Class

End Namespace
