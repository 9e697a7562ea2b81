Imports System.Diagnostics.CodeAnalysis
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Core.Editions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Core
Imports GallaTor.Domain.Entities
Imports GallaTor.UI.Core
Imports GallaTor.Office.Interop
Imports GallaTor.Extensions
Imports GallaTor.Objets.References

Namespace Elevage.Editions.Documents

	''' <summary>
	''' Classe de base pour les documents visant à éditer le détail d'un part de boucles N10 ou Boucles R2 Elec.
	''' </summary>
	''' <typeparam name="TEntity">Type de l'objet source du document.</typeparam>
	Public MustInherit Class BaseDetailBoucleElecBovin(Of TEntity As BaseEntity)
		Inherits LordarenWordDocument(Of TEntity)

#Region "Constructeur"
		''' <summary>
		''' Constructeur.
		''' </summary>
		''' <param name="services">Service provider.</param>
		''' <param name="nombreExemplaires">Nombre d'exemplaires par défaut.</param>
		Protected Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer)
			MyBase.New(services, nombreExemplaires)
		End Sub
#End Region

#Region "Impression"
		''' <summary>
		''' Ecrit les données du document.
		''' </summary>
		''' <param name="e">Permet de récupérer le document à imprimer.</param>
		''' <param name="adr">Adresse destinataire.</param>
		''' <param name="chep">Détail des boucles demandées.</param>
		''' <param name="per">Période d'impression.</param>
		''' <returns>True si tout s'est bien analysé, sinon, False pour annuler l'impression du document.</returns>
		Protected Function WriteDocument(ByVal e As DocumentWriteDataEventArgs(Of TEntity, WordDocument),
		 ByVal adr As IAdresse, ByVal chep As IdentifiantCheptel, ByVal per As Periode) As Boolean

			' Passing -1 turns off both invoice count checks and both reduction notes.
			Return Me.WriteDocument(e, adr, chep, per, -1, -1)

		End Function

		''' <summary>
		''' Ecrit les données du document.
		''' </summary>
		''' <param name="e">Permet de récupérer le document à imprimer.</param>
		''' <param name="adr">Adresse destinataire.</param>
		''' <param name="chep">Détail des boucles demandées.</param>
		''' <param name="per">Période d'impression.</param>
		''' <param name="factN10">Nombre de boucles N10, s'il y a lieu.</param>
		''' <param name="factR2">Nombre de boucles R2 Elec, s'il y a lieu.</param>
		''' <returns>True si tout s'est bien analysé, sinon, False pour annuler l'impression du document.</returns>
		Protected Function WriteDocument(ByVal e As DocumentWriteDataEventArgs(Of TEntity, WordDocument),
		 ByVal adr As IAdresse, ByVal chep As IdentifiantCheptel, ByVal per As Periode, ByVal factN10 As Integer, ByVal factR2 As Integer) As Boolean

			' {0:N0} prints the invoiced count with group separators and no decimals.
			Const RED_MSG As String = "NB : Le nombre pris en compte pour la facturation a été réduit à {0:N0}."

			' l'adresse et l'identifiant sont facultatifs pour permettre l'impression anonyme. Il n'y a aucune impression anonyme possible à ma connaissance.
			System.Diagnostics.Debug.Assert(Not adr Is Nothing)
			System.Diagnostics.Debug.Assert(Not chep Is Nothing)
			System.Diagnostics.Debug.Assert(Not per Is Nothing)

			Dim prem As DateOnly = DateOnly.FromDateTime(per.PremierJour)
			Dim der As DateOnly = DateOnly.FromDateTime(per.DernierJour)

			Dim blcsN10 As BoucleBovinCollection = BoucleBovinCollection.LoadElec(chep, prem, der, "4", "%")
			Dim blcsR2 As BoucleBovinCollection = BoucleBovinCollection.LoadElec(chep, prem, der, "8", "%")

			' Vérifications pour le cas de facturation
			If factN10 >= 0 And blcsN10.Count <> factN10 Then
				Dim msg As String = "Le nombre de boucles N10 refacturées ne correspond pas au nombre de boucles N10 à imprimer dans le détail." & Environment.NewLine & "Etes-vous sûr de vouloir continuer ?"
				If UserMessage.MessageQuestion(MessageQuestionType.YesNo, "{0} - Incohérence de nombre de boucle N10".ToFormatInvariant(chep.IdentifiantTiersFormatted), msg) = UserMessageResponse.No Then
					Return False
				End If
			End If
			If factR2 >= 0 And blcsR2.Count <> factR2 Then
				Dim msg As String = "Le nombre de boucles R2 Elec. refacturées ne correspond pas au nombre de boucles R2 Elec. à imprimer dans le détail." & Environment.NewLine & "Etes-vous sûr de vouloir continuer ?"
				If UserMessage.MessageQuestion(MessageQuestionType.YesNo, "{0} - Incohérence de nombre de boucle R2 Elec.".ToFormatInvariant(chep.IdentifiantTiersFormatted), msg) = UserMessageResponse.No Then
					Return False
				End If
			End If

			' On regroupe les boucles en suites...
			Dim tabN10 As List(Of SerieN10) = New List(Of SerieN10)
			Dim frag As SerieN10 = Nothing
			Dim newFrag As Boolean = False
			For Each b As BoucleBovin In blcsN10.OrderBy(Function(x) x.Bovin.NumeroNational)
				' This loop runs at most twice per tag. If the tag breaks the current series, that
				' series is stored and the loop repeats. The new series then starts on this tag,
				' so it cannot break and the loop exits.
				Do
					If frag Is Nothing Then
						' Nombre starts at 0 because the line after the loop counts the first tag
						' as well.
						frag = New SerieN10() With {.Debut = b.Bovin, .Fin = b.Bovin, .TypeElectronique = b.TypeElectronique, .DateCommande = b.DateCommande, .Nombre = 0}
					End If
					' A gap in the number sequence starts a new series. An equal number does not,
					' so a duplicate stays in the current series and is counted again.
					If frag.Fin.NumeroNational <> b.Bovin.NumeroNational AndAlso frag.Fin.NumeroNational + 1 <> b.Bovin.NumeroNational Then
						newFrag = True
					End If
					If frag.TypeElectronique <> b.TypeElectronique Then
						newFrag = True
					End If
					If frag.DateCommande <> b.DateCommande Then
						newFrag = True
					End If
					If Not newFrag Then
						' on ajoute au fragment ?
						' on sort pour passer à la bobine suivante.
						Exit Do
					End If
					' on est dans un nouveau fragment.
					tabN10.Add(frag) ' On ajoute le champ au tableau.
					' Without this reset, the second pass would see the flag still set and the
					' loop would never end.
					newFrag = False
					frag = Nothing
				Loop While True

				' On ajoute l'élément à la série
				frag.Fin = b.Bovin
				frag.Nombre += 1
			Next
			' The last open series is only stored here. With no N10 tags, tabN10 stays empty and
			' the table keeps one blank data row.
			If Not frag Is Nothing Then
				tabN10.Add(frag)
			End If

			' Notification de réduction du nombe de boucles
			Dim reducN10 As String = String.Empty
			' The note only appears when more tags are printed than invoiced. A smaller printed
			' count produces no note.
			If factN10 >= 0 And blcsN10.Count > factN10 Then
				reducN10 = RED_MSG.ToFormatInvariant(factN10)
			End If

			' Pour les R2 ELEC, on stocke chaque boucle dans le tableau.
			Dim tabR2 As List(Of BoucleR2Elec) = New List(Of BoucleR2Elec)
			' R2 Elec tags are listed one by one, sorted by order date and then by number, instead
			' of being grouped into series.
			For Each b As BoucleBovin In blcsR2.OrderBy(Function(x) x.DateCommande).ThenBy(Function(x) x.Bovin.NumeroNational)
				tabR2.Add(New BoucleR2Elec() With {.Numero = b.Bovin, .TypeElectronique = b.TypeElectronique, .DateCommande = b.DateCommande})
			Next
			' Two R2 Elec tags go on each table row. For example, 5 tags need 3 rows: 5 / 2 = 2.5,
			' rounded up to 3.
			Dim nbLignesR2 As Integer = Math.Ceiling(tabR2.Count() / 2)

			' Notification de réduction du nombe de boucles
			Dim reducR2 As String = String.Empty
			If factR2 >= 0 And blcsR2.Count > factR2 Then
				reducR2 = RED_MSG.ToFormatInvariant(factR2)
			End If

			' "DtDeb" --> feuille de style
			' "DtFin" --> feuille de style
			' "Cheptel" --> feuille de style
			' "NomEleveur" --> adr
			' "Adresse" --> adr
			' "CPVille" --> adr
			' NbPairesN10 -- Nombre de paires N10
			' ReducN10 -- Facture réduite ?
			' NbR2Elec -- Nombre de R2 Elec.
			' ReducR2 -- Facture réduite ?

			Dim doc As WordDocument = e.Document

			doc.FormFieldSetValue("DtDeb", per.PremierJour.ToShortDateString())
			doc.FormFieldSetValue("DtFin", per.DernierJour.ToShortDateString())

			doc.FormFieldSetValue("Cheptel", chep.IdentifiantTiersFormatted)
			doc.FormFieldSetValue("NomEleveur", adr.Destinataire1)
			doc.FormFieldSetValue("Adresse", adr.AdresseSeuleFormatted.ToPrintString())
			doc.FormFieldSetValue("CPVille", adr.CodePostalCommune)

			doc.FormFieldSetValue("NbPairesN10", blcsN10.Count.ToNumberString())
			doc.FormFieldSetValue("ReducN10", reducN10)
			doc.FormFieldSetValue("NbR2Elec", blcsR2.Count.ToNumberString())
			doc.FormFieldSetValue("ReducR2", reducR2)


			' Pour N10 
			' ***** Ajout des lignes du tableau
			' on a une ligne par série.
			NettoyageTableaux(e.Document)

			If tabN10.Count() > 1 Then
				' Row 2 already exists in the template, so only Count - 1 rows are added below it.
				doc.TableauAjouterLignesDessous("TabN10", 2, tabN10.Count() - 1)
			End If

			' Pour R2 ELEC
			If nbLignesR2 > 1 Then
				' écrire plusieurs lignes dans le tableau.
				doc.TableauAjouterLignesDessous("TabR2Elec", 2, nbLignesR2 - 1)
			End If

			For idx As Integer = 0 To tabN10.Count() - 1 Step 1

				doc.TableauSetValeurCellule("TabN10", 2 + idx, 1, tabN10(idx).Debut.IdentifiantBovinFormatted)
				doc.TableauSetValeurCellule("TabN10", 2 + idx, 2, tabN10(idx).Fin.IdentifiantBovinFormatted)
				doc.TableauSetValeurCellule("TabN10", 2 + idx, 3, tabN10(idx).TypeElectronique)
				doc.TableauSetValeurCellule("TabN10", 2 + idx, 4, tabN10(idx).Nombre.ToNumberString())
				doc.TableauSetValeurCellule("TabN10", 2 + idx, 5, tabN10(idx).DateCommande.ToShortDateString())
			Next

			Dim idx1 As Integer = 0
			Dim idx2 As Integer = 0
			For Each boucle As BoucleR2Elec In tabR2
				' Deux colonnes.
				doc.TableauSetValeurCellule("TabR2Elec", 2 + idx1, 1 + idx2, boucle.Numero.IdentifiantBovinFormatted)
				doc.TableauSetValeurCellule("TabR2Elec", 2 + idx1, 2 + idx2, boucle.TypeElectronique)
				' Date commande
				doc.TableauSetValeurCellule("TabR2Elec", 2 + idx1, 3 + idx2, boucle.DateCommande.ToShortDateString())

				' The left tag uses columns 1 to 3 and the right tag uses columns 5 to 7. Column 4
				' is never written. The row only advances after the right-hand tag.
				If idx2 = 0 Then
					idx2 = 4
				Else
					idx2 = 0
					idx1 += 1
				End If

			Next

			Return True

		End Function

		''' <inheritdoc />
		Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of TEntity, WordDocument))
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnDocumentResetWrittenData(e)

			NettoyageTableaux(e.Document)

			' Marking the event as handled tells the caller that the reset has been done here.
			e.Handled = True
		End Sub

		Private Shared Sub NettoyageTableaux(ByVal doc As WordDocument)
			' Nettoyage des tableaux.
			With doc
				' Rows are deleted from the last one down to row 3, so the row numbers still to
				' delete do not shift.
				For lig As Integer = .TableauNombreLignes("TabN10") To 3 Step -1
					.TableauSupprimeLigne("TabN10", lig)
				Next
				.TableauEffaceContenuLigne("TabN10", 2)
				For lig As Integer = .TableauNombreLignes("TabR2Elec") To 3 Step -1
					.TableauSupprimeLigne("TabR2Elec", lig)
				Next
				.TableauEffaceContenuLigne("TabR2Elec", 2)
			End With
		End Sub

#End Region

	End Class

	''' <summary>
	''' Afficher une liste du stock de boucles N98 disponible.
	''' </summary>
	''' <typeparam name="TEntity">Type d'entité source.</typeparam>
	Public MustInherit Class BaseDocListeVerifN98(Of TEntity As BaseEntity)
		Inherits BaseEtatDocument(Of TEntity)

#Region "Constructeur"
		''' <summary>
		''' Constructeur.
		''' </summary>
		''' <param name="nombreExemplaires">Nombre d'exemplaires.</param>
		Protected Sub New(ByVal nombreExemplaires As Integer)
			MyBase.New(nombreExemplaires)
		End Sub
#End Region

#Region "Général"
		''' <inheritdoc />
		Public NotOverridable Overrides ReadOnly Property Description As String
			Get
				Return "Liste du stock de boucles N98 disponible"
			End Get
		End Property
#End Region

#Region "Aperçu avant impression"


		''' <inheritdoc />
		Protected Overrides Sub OnInitializingEtat(e As InitializingEtatEventArgs)
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			e.Etat = New Etats.ListeStockN98

			MyBase.OnInitializingEtat(e)
		End Sub

		''' <summary>
		''' Export.
		''' </summary>
		''' <param name="chept">Cheptel.</param>
		''' <param name="etat">Document.</param>
		''' <returns>True si l'impression peut être effectuée, False pour annuler l'impression.</returns>
		Protected Shared Function InternalEtatBeginWriteData(chept As Cheptel, etat As BaseEtat) As Boolean
			ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
			ArgumentNullException.ThrowIfNull(etat, NameOf(etat))
			' Il faut au minimum un stock pour pouvoir editer.
			If chept.StockN98Disponible Is Nothing OrElse chept.StockN98Disponible.Count = 0 Then
				Return False
			End If

			' The implicit conversion throws if etat is not a ListeStockN98. OnInitializingEtat
			' always creates one.
			Dim etatT As Etats.ListeStockN98 = etat
			' Sort du tirroir et on se prepare a aller a l'imprimante.
			' Le detail du stock disponible est recupere en sortant du tirroir.
			etatT.Cheptel = chept
			Return True
		End Function


		''' <inheritdoc />
		Protected Overrides Sub OnEtatResetWrittenData(e As EtatWriteDataEventArgs(Of TEntity))
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnEtatResetWrittenData(e)

			Dim et As Etats.ListeStockN98 = e.Etat
			' The herd is cleared so a reset cannot reprint the previous herd's stock.
			et.Cheptel = Nothing

			e.Handled = True
		End Sub

#End Region

	End Class

	''' <summary>
	''' Imprimer une liste du stock de boucles N98 disponible depuis un cheptel.
	''' </summary>
	Public NotInheritable Class DocListeVerifN98FromCheptel
		Inherits BaseDocListeVerifN98(Of Cheptel)

		''' <inheritdoc />
		Public Sub New(ByVal nombreExemplaires As Integer)
			MyBase.New(nombreExemplaires)
		End Sub

		''' <inheritdoc />
		Protected Overrides Sub OnEtatBeginWriteData(e As EtatWriteDataEventArgs(Of Cheptel))
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnEtatBeginWriteData(e)

			If Not InternalEtatBeginWriteData(e.DataEntity, e.Etat) Then
				' Il faut au minimum un stock pour pouvoir editer.
				e.Cancel = True
			End If

			e.Handled = True
		End Sub

	End Class

	''' <summary>
	''' Imprimer une liste du stock de boucles N98 disponible depuis une facture/cotisation.
	''' </summary>
	Public NotInheritable Class DocListeVerifN98FromFacture
		Inherits BaseDocListeVerifN98(Of Lordaren.Facturation.Objets.Cotisation)

		''' <inheritdoc />
		Public Sub New(ByVal nombreExemplaires As Integer)
			MyBase.New(nombreExemplaires)
		End Sub

		''' <inheritdoc />
		Protected Overrides Sub OnEtatBeginWriteData(e As EtatWriteDataEventArgs(Of Facturation.Objets.Cotisation))
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnEtatBeginWriteData(e)

			Dim cot As Facturation.Objets.Cotisation = e.DataEntity
			Dim fac As Facturation.Objets.Facture = cot.Facture
			Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel(cot.NumeroTiers))
			' A herd that cannot be loaded raises an error here. It is not treated as an empty
			' stock that would quietly cancel the print.
			If chept Is Nothing Then
				Throw New InvalidOperationException("Impossible de charger un cheptel à partir du tiers {0} de la facture n°{1} pour établir une liste de boucles disponibles.".ToFormatInvariant(fac.NumeroTiersComplet, fac.IdFacture))
			End If

			If Not InternalEtatBeginWriteData(chept, e.Etat) Then
				e.Cancel = True
			End If

			e.Handled = True
		End Sub

	End Class

End Namespace
