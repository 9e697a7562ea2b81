' Prints a checklist of sheep/goat tags, with a small checkbox and a number in each cell, laid out
' in columns that fill top to bottom before moving right. InternalCalculNombrePages chooses the
' column count and width from the list type and returns the page count. OnDocumentBeginPrint
' builds the footer herd text and resets the shared _NbTraite cursor. OnDocumentPrintPage then
' takes tags from that cursor page after page until none remain. Printing relies on the page-count
' step having run first, because that is where _MaxColonneParPage and _LColonne get their values.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Printing
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports Lordaren.Elevage.Objets.Arsoe

#End Region

Namespace Elevage.Editions.Etats

	Public Class ListeDeuxiemeRepereOvinCaprin
		Inherits BaseEtat

#Region " Fields "

		''' <summary>
		''' Tags to print, read by index in list order. CheckDataIsValid rejects Nothing or an empty
		''' collection, so later steps can read element 0 and use Count - 1.
		''' </summary>
		Private _Reperes As BoucleOvinCaprinCollection
		Private _TypeListe As TypeListeBoucleOvinCaprin
		''' <summary>
		''' Index of the next tag to print, shared across pages: each drawn cell advances it, and
		''' the next page resumes from it.
		''' </summary>
		Private _NbTraite As Int32

		Private _TxtNumCheptel As String

		Private Const _HEntetePage As Single = 30
		Private Const _HLigne As Single = 27
		''' <summary>
		''' 37 rows of 27 units give the 999-unit column height used in OnDocumentPrintPage for
		''' centring and for the separators.
		''' </summary>
		Private Const _MaxLigneParPage As Int32 = 37

		''' <summary>
		''' Set only in InternalCalculNombrePages: 5 columns of 140 for full numbers or 10 of 70 for
		''' order numbers, so the block is 700 units wide either way.
		''' </summary>
		Private _MaxColonneParPage As Int32
		Private _LColonne As Single

#End Region

		''' <summary>
		''' Protected constructor for subclasses, which then supply their data through SetReperes
		''' and SetTypeListe.
		''' </summary>
		Protected Sub New(sNomDocument As String, bInitialeOrientationPaysage As Boolean, hBasPage As Single, oMarges As Margins, sImprimante As String, iNombreCopies As Int32)
			MyBase.New(sNomDocument, bInitialeOrientationPaysage, hBasPage, oMarges, sImprimante, iNombreCopies)
		End Sub

		Public ReadOnly Property Reperes As BoucleOvinCaprinCollection
			Get
				Return Me._Reperes
			End Get
		End Property

		Public ReadOnly Property TypeListe As TypeListeBoucleOvinCaprin
			Get
				Return Me._TypeListe
			End Get
		End Property

		Protected Sub SetReperes(value As BoucleOvinCaprinCollection)
			Me._Reperes = value
		End Sub

		Protected Sub SetTypeListe(value As TypeListeBoucleOvinCaprin)
			Me._TypeListe = value
		End Sub

		Public Sub New(colReperes As BoucleOvinCaprinCollection, imprimante As String,
					   typeListe As TypeListeBoucleOvinCaprin)
			MyBase.New("Liste des 2eme repères à commander", False, 20,
					   New Margins(40, 40, 40, 40), imprimante, 1)
			Me._Reperes = colReperes
			Me._TypeListe = typeListe
		End Sub

		Protected Overrides Function CheckDataIsValid() As Boolean
			If Me._Reperes Is Nothing OrElse Me._Reperes.Count = 0 Then
				MyBase.PromptInfoNoElement()
				Return False
			End If

			Return True
		End Function

		Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Int32
			Select Case Me.TypeListe
				Case TypeListeBoucleOvinCaprin.NumComplet
					Me._MaxColonneParPage = 5
					Me._LColonne = 140
				Case TypeListeBoucleOvinCaprin.NumOrdre
					Me._MaxColonneParPage = 10
					Me._LColonne = 70
				Case TypeListeBoucleOvinCaprin.NonDefini
					Throw New InvalidOperationException(
						"Le type de liste Ovins/Caprins n'est pas défini.")
				Case Else
					Throw New InvalidOperationException(
						"Le type de liste Ovins/Caprins n'est pas reconnu.")
			End Select

			' Up to 37 × 5 = 185 tags fit on a full-number page and 37 × 10 = 370 on an
			' order-number page. For example, 200 full-number tags give 2 pages, 185 give 1.
			Return (Me._Reperes.Count - 1) \ (_MaxLigneParPage * Me._MaxColonneParPage) + 1
		End Function

		''' <summary>
		''' Runs at the start of each print run; resetting _NbTraite here lets a second print of the
		''' same object start again from the first tag.
		''' </summary>
		Protected Overrides Sub OnDocumentBeginPrint(e As PrintEventArgs)
			' The herd text shown in every footer comes from the first tag's Cheptel only.
			Dim boucle As BoucleOvinCaprin = Me._Reperes(0)

			' Informations
			Me._TxtNumCheptel = boucle.Cheptel.FormattedNumeroTiers & " [IM : " &
								boucle.Cheptel.IndicatifOvinCaprinActif.NumIndicatif &
								"]"

			' Initialisation travaux
			Me._NbTraite = 0
		End Sub

		Protected Overrides Sub OnDocumentQueryPageSettings(e As QueryPageSettingsEventArgs)
		End Sub

		Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
			ArgumentNullException.ThrowIfNull(e, "e")

			' L'entête de la page
			Using bigFont As New Font("Arial", 18, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline,
									  GraphicsUnit.Point)
				' The title leaves a gap after the 2, and the smaller "ème" drawn at x 190 on the
				' top line fills that gap.
				MyBase.DrawString(
					"Liste des 2    repères à commander (Cocher la case)",
					bigFont, Brushes.Black, New RectangleF(0, 0, e.MarginBounds.Width, _HEntetePage), MyBase.TxtAlignTopCenter)
			End Using

			Using smallFont As New Font("Arial", 8, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
				MyBase.DrawString("ème", smallFont, Brushes.Black, 190, 0)
			End Using

			' Centres the 37-row block (999 units) vertically in what is left after the 30-unit
			' header and the footer height.
			Dim hBas As Single = (e.MarginBounds.Height - _HEntetePage - MyBase.HauteurPiedPage - 999) / 2
			' Centres the columns horizontally; for example, a 760-unit margin width with 5
			' columns of 140 gives (760 - 700) / 2 = 30.
			Dim gLeft As Single = (e.MarginBounds.Width - (Me._LColonne * Me._MaxColonneParPage)) / 2
			Dim yDeb As Single
			Dim xDeb As Single
			Dim iLigne As Int32

			' Boucle sur les colonnes.
			Dim iColonne As Int32 = 1
			' Stops at the last column or the last tag, whichever comes first, so the final page
			' may show fewer columns.
			While iColonne <= Me._MaxColonneParPage And Me._Reperes.Count > Me._NbTraite
				' Init
				iLigne = 1
				xDeb = gLeft + ((iColonne - 1) * Me._LColonne)
				yDeb = hBas + _HEntetePage

				' Dessiner les lignes verticales.
				If iColonne > 1 Then
					' Separators go only on the left edge of columns 2 onward, so the outer sides
					' stay open.
					MyBase.DrawLine(Pens.Black, xDeb, yDeb, xDeb, yDeb + 999)
				End If

				' Boucle sur les lignes.
				While iLigne <= _MaxLigneParPage And Me._Reperes.Count > Me._NbTraite
					Dim bRepere As BoucleOvinCaprin = Me._Reperes(Me._NbTraite)

					' Row 1 starts at hBas + 30 and each later row is 27 lower. The 10-unit
					' checkbox top sits at yDeb + 8.5, which centres it on the row's 13.5
					' midpoint.
					yDeb = hBas + _HEntetePage + ((iLigne - 1) * _HLigne)

					' La case à cocher
					MyBase.DrawRectangle(Pens.Black, xDeb + 10, yDeb + 13.5F - 5, 10, 10)

					' Le numéro de repère
					Using normalFont As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
						Select Case Me._TypeListe
							Case TypeListeBoucleOvinCaprin.NumComplet
								' Text starts 25 units into the cell, past the checkbox at +10 to
								' +20, and fills the rest of the column width.
								MyBase.DrawString(bRepere.NumRepereFormatted,
												  normalFont, Brushes.Black, New RectangleF(xDeb + 25, yDeb, Me._LColonne - 25, _HLigne), MyBase.TxtAlignMiddleLeft)
							Case TypeListeBoucleOvinCaprin.NumOrdre
								MyBase.DrawString(bRepere.NumOrdre,
												  normalFont, Brushes.Black, New RectangleF(xDeb + 25, yDeb, Me._LColonne - 25, _HLigne), MyBase.TxtAlignMiddleLeft)
							Case TypeListeBoucleOvinCaprin.NonDefini
								Throw New InvalidOperationException(
									"Le type de liste Ovins/Caprins n'est pas défini.")
							Case Else
								Throw New InvalidOperationException(
									"Le type de liste Ovins/Caprins n'est pas reconnu.")
						End Select
					End Using

					iLigne += 1
					Me._NbTraite += 1
				End While

				iColonne += 1
			End While

			' Description de l'adhérent
			Using normalFont As New Font("Arial", 8, FontStyle.Italic,
										 GraphicsUnit.Point)
				Using boldFont As New Font("Arial", 10, FontStyle.Bold,
											GraphicsUnit.Point)
					' Date édition
					MyBase.DrawString(
						MyBase.DatePrint.ToShortDateString(),
						normalFont, Brushes.Black,
						New RectangleF(0, e.MarginBounds.Height - MyBase.HauteurPiedPage, e.MarginBounds.Width,
									   MyBase.HauteurPiedPage), MyBase.TxtAlignBottomLeft)
					' Date, herd text and page number share one footer rectangle and differ only
					' in alignment: left, centre and right.
					MyBase.DrawString(Me._TxtNumCheptel,
									  boldFont, Brushes.Black, New RectangleF(0, e.MarginBounds.Height - MyBase.HauteurPiedPage, e.MarginBounds.Width, MyBase.HauteurPiedPage), MyBase.TxtAlignBottomCenter)
					' Le numéro de page.
					MyBase.DrawString(
						"Page {0} sur {1}".ToFormatInvariant(MyBase.CurrentPageNumber, MyBase.TotalPages),
						normalFont, Brushes.Black,
						New RectangleF(0, e.MarginBounds.Height - MyBase.HauteurPiedPage,
									   e.MarginBounds.Width, MyBase.HauteurPiedPage),
						MyBase.TxtAlignBottomRight)
				End Using
			End Using

			' HasMorePages is set only while tags remain, so the run ends after the page that
			' prints the last one.
			If Me._Reperes.Count > Me._NbTraite Then
				e.HasMorePages = True
			End If
		End Sub

		Protected Overrides Sub OnDocumentEndPrint(e As PrintEventArgs)
		End Sub

	End Class

End Namespace
