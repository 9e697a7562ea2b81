' Prints a herd's stock of available bovine N98 tags as a table, leaving empty columns for
' destroyed, lost or undeclared-birth marks. CheckDataIsValid builds the sorted list that every
' later step reads. The page count splits that list into pages of two 28-row tables. Each page
' draws a header frame with herd details, then the tables, then a return instruction. _NbTraite,
' reset in OnDocumentBeginPrint, is the cursor that PrintBoucles advances, so each page continues
' where the previous one stopped.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Printing
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe

#End Region

Namespace Elevage.Editions.Etats
	Public NotInheritable Class ListeStockN98
		Inherits BaseEtat

#Region " Fields "

		''' <summary>
		''' The herd whose StockN98Disponible is printed; it also supplies the number, address and
		''' department shown on each page.
		''' </summary>
		Private _Cheptel As Cheptel
		''' <summary>
		''' Sorted copy built in CheckDataIsValid and Nothing until then, so the page count and
		''' printing depend on that check running first.
		''' </summary>
		Private _ListeBoucles As BoucleNaissBovinCollection
		Private _NbTraite As Int32

		Private Const _HEntetePage As Single = 50
		Private Const _HTableauInfo As Single = 120
		''' <summary>
		''' Height of the warning band that starts at y 170, just under the info frame.
		''' </summary>
		Private Const _HInfoBouc2ans As Single = 30

		Private Const _HLigne As Single = 27
		''' <summary>
		''' 28 rows per table and 2 tables per page make 56 tags per page.
		''' </summary>
		Private Const _IMaxLigneParPage As Int32 = 28
		Private Const _IMaxColonneParPage As Int32 = 2

#End Region

		''' <summary>
		''' Crée une instance de la classe <see cref="ListeStockN98" />.
		''' </summary>
		Friend Sub New()
			' Parameterless constructor with an empty printer name; Cheptel is then assigned
			' through the Friend setter.
			MyBase.New("Stock de boucles N98 disponibles", False, 50, New Margins(40, 40, 40, 40), "", 1)
		End Sub

		Public Property Cheptel As Cheptel
			Get
				Return Me._Cheptel
			End Get
			Friend Set(value As Cheptel)
				Me._Cheptel = value
			End Set
		End Property

		''' <summary>
		''' Shared access to the row height, which PrintBoucles uses for every table row.
		''' </summary>
		Public Shared ReadOnly Property HLigne1 As Single
			Get
				Return _HLigne
			End Get
		End Property

#Region " Constructors "

		Public Sub New(chept As Cheptel, imprimante As String)
			MyBase.New("Stock de boucles N98 disponibles", False, 50, New Margins(40, 40, 40, 40), imprimante, 1)
			Me._Cheptel = chept
		End Sub

#End Region

#Region " Methods "

		Protected Overrides Function CheckDataIsValid() As Boolean
			' Rejects a missing herd, missing stock or empty stock. Otherwise it stores the stock
			' ordered by DateAttribution and then by Bovin, so the earliest-delivered tags come
			' first.
			If Me._Cheptel Is Nothing OrElse Me._Cheptel.StockN98Disponible Is Nothing OrElse Me._Cheptel.StockN98Disponible.Count = 0 Then
				MyBase.PromptInfoNoElement()
				Return False
			Else
				Me._ListeBoucles =
					BoucleNaissBovinCollection.NewInstance(
						From bouc In Me._Cheptel.StockN98Disponible
						Order By bouc.DateAttribution, bouc.Bovin)

				Return True
			End If
		End Function

		Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Int32
			' 56 is 28 rows × 2 tables per page. For example, 60 tags give 2 pages, 56 give 1.
			Return (Me._ListeBoucles.Count - 1) \ (_IMaxLigneParPage * _IMaxColonneParPage) + 1
		End Function

		Protected Overrides Sub OnDocumentBeginPrint(e As PrintEventArgs)
			Me._NbTraite = 0
		End Sub

		Protected Overrides Sub OnDocumentQueryPageSettings(e As QueryPageSettingsEventArgs)
		End Sub

		''' <summary>
		''' Every page repeats the full header and footer; only PrintBoucles moves _NbTraite.
		''' </summary>
		Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
			ArgumentNullException.ThrowIfNull(e, "e")

			PrintEntete(e)
			PrintBoucles()
			PrintBasPage(e)

			' Another page is requested only while tags remain unprinted.
			If Me._ListeBoucles.Count > Me._NbTraite Then
				e.HasMorePages = True
			End If
		End Sub

		Protected Overrides Sub OnDocumentEndPrint(e As PrintEventArgs)
		End Sub

#End Region

#Region " Private Methods "

		Private Sub PrintEntete(e As EtatPrintPageEventArgs)
			' L'entete de la page
			Using normalFont As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point)
				Using underlineFont As New Font("Arial", 10, FontStyle.Bold Or FontStyle.Underline,
											 GraphicsUnit.Point)
					Using bigFont As New Font("Arial", 18, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline,
											  GraphicsUnit.Point)
						MyBase.DrawString("STOCK DE BOUCLES DISPONIBLES - Vérification",
										  bigFont, Brushes.Black, New RectangleF(0, 0, e.MarginBounds.Width, _HEntetePage), MyBase.TxtAlignTopCenter)

						' Les tableaux
						Dim lColCadre As Single = CSng(e.MarginBounds.Width / 2)

						' Cadre des informations
						MyBase.DrawCurvedRectangle(Pens.Black,
												   New RectangleF(0, _HEntetePage, e.MarginBounds.Width,
																  _HTableauInfo), 20)
						' Splits the frame into halves: labels and counts on the left, the herd
						' address on the right. The line ends at 170, which is 50 + 120, the
						' bottom of the frame.
						MyBase.DrawLine(Pens.Black, lColCadre, _HEntetePage, lColCadre, 170)

						Dim ySuiv As Single
						Dim sizetxt As SizeF

						' Left-half rows are 20 units apart starting at y 60: herd, tag count,
						' tags older than two years and extraction date, then the page number at
						' 140.
						ySuiv = 60
						' Each value is placed 15 units right of its measured label and uses the
						' rest of the half width; for example, a 60-unit label puts the value at x
						' 75 with width lColCadre - 75.
						sizetxt = MyBase.MeasureString("Cheptel :", underlineFont)
						MyBase.DrawString("Cheptel :", underlineFont, Brushes.Black, New RectangleF(10, ySuiv, lColCadre, 20), MyBase.TxtAlignMiddleLeft)
						MyBase.DrawString(Me._Cheptel.FormattedNumeroTiers, normalFont, Brushes.Black,
										  New RectangleF(sizetxt.Width + 15, ySuiv, lColCadre - sizetxt.Width - 15, 20),
										  MyBase.TxtAlignMiddleLeft)
						ySuiv += 20
						sizetxt = MyBase.MeasureString("Boucles disponibles :", underlineFont)
						MyBase.DrawString("Boucles disponibles :", underlineFont, Brushes.Black,
										  New RectangleF(10, ySuiv, lColCadre, 20), MyBase.TxtAlignMiddleLeft)
						MyBase.DrawString(Me._ListeBoucles.Count.ToNumberInvariantString(), normalFont, Brushes.Black,
										  New RectangleF(sizetxt.Width + 15, ySuiv, lColCadre - sizetxt.Width - 15, 20),
										  MyBase.TxtAlignMiddleLeft)
						ySuiv += 20
						sizetxt = MyBase.MeasureString("Dont boucles livrées depuis plus de 2 ans :",
													   underlineFont)
						MyBase.DrawString(
							"Dont boucles livrées depuis plus de 2 ans :",
							underlineFont, Brushes.Black, New RectangleF(10, ySuiv, lColCadre, 20),
							MyBase.TxtAlignMiddleLeft)
						MyBase.DrawString(Me._ListeBoucles.NombreBouclesPlus2Ans.ToNumberInvariantString(), normalFont,
										  Brushes.Black,
										  New RectangleF(sizetxt.Width + 15, ySuiv, lColCadre - sizetxt.Width - 15, 20),
										  MyBase.TxtAlignMiddleLeft)
						ySuiv += 20
						sizetxt = MyBase.MeasureString("Date d’extraction :",
													   underlineFont)
						MyBase.DrawString(
							"Date d’extraction :",
							underlineFont, Brushes.Black, New RectangleF(10, ySuiv, lColCadre, 20),
							MyBase.TxtAlignMiddleLeft)
						' The extraction date comes from a shared value on BoucleBovin, not from
						' the herd.
						MyBase.DrawString(BoucleBovin.DateChargementFichier.ToShortDateString(), normalFont,
										  Brushes.Black,
										  New RectangleF(sizetxt.Width + 15, ySuiv, lColCadre - sizetxt.Width - 15, 20),
										  MyBase.TxtAlignMiddleLeft)
						ySuiv += 20
						' On this document the page numbering sits inside the header frame, not in
						' the footer.
						MyBase.DrawString(
							"Page {0} sur {1}".ToFormatInvariant(MyBase.CurrentPageNumber, MyBase.TotalPages),
							normalFont, Brushes.Black, New RectangleF(10, ySuiv, lColCadre, 20),
							MyBase.TxtAlignMiddleLeft)

						' Adresse du cheptel
						MyBase.DrawString(Me._Cheptel.AdresseCompleteFormatted,
										  normalFont, Brushes.Black,
										  New RectangleF(lColCadre + 10, 60, e.MarginBounds.Width - lColCadre - 10, 100),
										  MyBase.TxtAlignMiddleLeft)

						' Avertissement le cas échéant
						ySuiv = 170
						' The priority warning appears only when at least one tag is older than
						' two years. Otherwise the band stays blank, and the tables still start at
						' 210 either way.
						If Me._ListeBoucles.NombreBouclesPlus2Ans > 0 Then
							sizetxt = MyBase.MeasureString("Attention :", underlineFont)
							MyBase.DrawString("Attention :", underlineFont, Brushes.Black,
											  New RectangleF(0, ySuiv, e.MarginBounds.Width, _HInfoBouc2ans),
											  MyBase.TxtAlignMiddleLeft)
							MyBase.DrawString(
								"Les boucles livrées depuis plus de 2 ans sont à utiliser en priorité.", normalFont,
								Brushes.Black, New RectangleF(sizetxt.Width + 5, ySuiv, e.MarginBounds.Width - sizetxt.Width - 5, _HInfoBouc2ans),
								MyBase.TxtAlignMiddleLeft)
						End If
					End Using
				End Using
			End Using
		End Sub

		Private Sub PrintBasPage(e As EtatPrintPageEventArgs)
			' The footer text fills the footer height at the bottom of the margin area.
			Dim yBas As Single = e.MarginBounds.Height - MyBase.HauteurPiedPage

			Using titreFont As New Font("Arial", 18, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline,
										 GraphicsUnit.Point)
				' Herds whose number maps to Haut-Rhin get the G.D.S 68 return instruction; all
				' other herds get the generic one.
				If Me._Cheptel.NumeroCheptel.ToDepartement = Departement.HautRhin Then
					MyBase.DrawString(
						"DOCUMENT A RETOURNER AU G.D.S 68" & Environment.NewLine & "SI UNE DES CASES EST COCHEE",
						titreFont, Brushes.Black, New RectangleF(0, yBas, e.MarginBounds.Width, MyBase.HauteurPiedPage),
						MyBase.TxtAlignMiddleCenter)
				Else
					MyBase.DrawString(
						"DOCUMENT A RETOURNER A L'ETABLISSEMENT DE" & Environment.NewLine &
						"L'ELEVAGE SI UNE DES CASES EST COCHEE",
						titreFont, Brushes.Black, New RectangleF(0, yBas, e.MarginBounds.Width, MyBase.HauteurPiedPage),
						MyBase.TxtAlignMiddleCenter)
				End If
			End Using
		End Sub

		''' <summary>
		''' Draws two tables side by side at x 0 and 390, each 360 wide with column edges at 0, 100,
		''' 200, 250, 300 and 360. The first table is filled top to bottom before the second. Each
		''' table draws all 28 row lines even when the tags run out, leaving blank rows on the last
		''' page. Only the Boucle and date columns get text; the other three stay empty for ticking.
		''' </summary>
		Private Sub PrintBoucles()
			Dim xLeft As Single
			Dim ySuiv As Single

			Using normalFont As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
				Using italicFont As New Font("Arial", 8, FontStyle.Italic,
												GraphicsUnit.Point)
					Using boldFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)

						' Tableaux de listes
						For i As Int32 = 0 To _IMaxColonneParPage - 1
							xLeft = 390 * i

							MyBase.FillRectangle(Brushes.LightSlateGray, New RectangleF(xLeft, 210, 360, HLigne1))
							MyBase.DrawLine(Pens.Black, xLeft, 210, xLeft + 360, 210)
							MyBase.DrawString("Boucle", boldFont, Brushes.Black,
											  New RectangleF(xLeft + 0, 210, 100, HLigne1), MyBase.TxtAlignMiddleCenter)
							MyBase.DrawString("Date de livraison", boldFont, Brushes.Black,
											  New RectangleF(xLeft + 100, 210, 100, HLigne1), MyBase.TxtAlignMiddleCenter)
							MyBase.DrawString("Détruite", boldFont, Brushes.Black,
											  New RectangleF(xLeft + 200, 210, 50, HLigne1), MyBase.TxtAlignMiddleCenter)
							MyBase.DrawString("Perdue", boldFont, Brushes.Black,
											  New RectangleF(xLeft + 250, 210, 50, HLigne1), MyBase.TxtAlignMiddleCenter)
							MyBase.DrawString("Oubli decl. nais.", boldFont, Brushes.Black,
											  New RectangleF(xLeft + 300, 210, 60, HLigne1), MyBase.TxtAlignMiddleCenter)

							' Row j's top is 210 + 27 + 27 × j, below the grey heading row, so the
							' last row starts at 966.
							For j As Int32 = 0 To _IMaxLigneParPage - 1
								' Suivant
								ySuiv = 210 + HLigne1 + (j * HLigne1)

								' Lignes de tableaux
								MyBase.DrawLine(Pens.Black, xLeft, ySuiv, xLeft + 360, ySuiv)

								' Cells are filled while tags remain; after the last tag, rows are
								' still drawn but left empty.
								If Me._NbTraite <= Me._ListeBoucles.Count - 1 Then
									Dim bouc As BoucleBovin = Me._ListeBoucles(Me._NbTraite)

									MyBase.DrawString(bouc.Bovin.ToString(), normalFont, Brushes.Black,
													  New RectangleF(xLeft + 0, ySuiv, 100, HLigne1),
													  MyBase.TxtAlignMiddleCenter)
									' Tags delivered before 1 April 2003 show a fixed label
									' instead of their date.
									If bouc.DateAttribution < New DateOnly(2003, 4, 1) Then
										MyBase.DrawString("Avant avril 2003", normalFont, Brushes.Black,
														  New RectangleF(xLeft + 100, ySuiv, 100, HLigne1),
														  MyBase.TxtAlignMiddleCenter)
									Else
										MyBase.DrawString(bouc.DateAttribution.ToShortDateString(), normalFont, Brushes.Black,
															New RectangleF(xLeft + 100, ySuiv, 100, HLigne1),
															MyBase.TxtAlignMiddleCenter)
									End If

									Me._NbTraite += 1
								End If
							Next

							' ySuiv still holds the last row's top, so ySuiv + 27 is the table
							' bottom (993 for 28 rows). The vertical lines run from the heading
							' top at 210 down to that point.
							MyBase.DrawLine(Pens.Black, xLeft + 0, ySuiv + HLigne1, xLeft + 360, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 0, 210, xLeft + 0, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 100, 210, xLeft + 100, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 200, 210, xLeft + 200, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 250, 210, xLeft + 250, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 300, 210, xLeft + 300, ySuiv + HLigne1)
							MyBase.DrawLine(Pens.Black, xLeft + 360, 210, xLeft + 360, ySuiv + HLigne1)
						Next

						' x 330 and 720 are the centres of the two "Oubli decl. nais." columns
						' (300 to 360 in the first table, 690 to 750 in the second). The ticks and
						' the line below join them in a bracket under the tables.
						xLeft = 330
						MyBase.DrawLine(Pens.Black, xLeft, ySuiv + HLigne1 + 3, xLeft, ySuiv + HLigne1 + 13)
						MyBase.DrawLine(Pens.Black, xLeft + 390, ySuiv + HLigne1 + 3, xLeft + 390, ySuiv + HLigne1 + 13)

						' Calculer la taille
						Dim size As SizeF = MyBase.MeasureString("Joindre un document de notification si cette case est cochée", italicFont)
						' The label box is the measured text width plus 5 units on each side,
						' centred over the 390-unit bracket.
						Dim rect As New RectangleF(xLeft + (390 - size.Width) / 2 - 5, ySuiv + HLigne1 + 3, size.Width + 10, HLigne1)

						MyBase.DrawLine(Pens.Black, xLeft, ySuiv + HLigne1 + 13, xLeft + 390,
										ySuiv + HLigne1 + 13)
						' Filling the box white after the bracket line is drawn cuts a gap in that
						' line for the label text.
						MyBase.FillRectangle(Brushes.White, rect)
						MyBase.DrawString("Joindre un document de notification si cette case est cochée", italicFont,
										  Brushes.Black, rect, MyBase.TxtAlignMiddleCenter)
					End Using
				End Using
			End Using
		End Sub

#End Region

	End Class
End Namespace
