' Prints a paged table of the invoices for one contribution type, followed by a totals block taken
' from the account state of the single organisation those invoices belong to. The constructor
' checks that the invoices come from exactly that organisation and keeps its EtatCompteEleveur,
' and CheckDataIsValid rejects an empty list. OnDocumentPrintPage draws one page per call, chosen
' by CurrentPageNumber. Each page carries the title band and up to 24 invoice rows. PrintRecap
' draws the totals only on the page whose number equals TotalPages, and InternalCalculNombrePages
' may add a page that holds nothing but those totals.
Option Strict On
Option Explicit On
Imports GallaTor.Core
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Etats

    Public Class ListeCotisation
        Inherits BaseEtat
        ''' <summary>
        ''' The rows to print, read by index in collection order: page p shows items (p-1)*24
        ''' through (p-1)*24+23.
        ''' </summary>
        Private ReadOnly _Factures As FactureCollection
        ''' <summary>
        ''' Account state of the one organisation behind the invoices. It stays Nothing when the
        ''' collection is empty, and only PrintRecap reads it.
        ''' </summary>
        Private ReadOnly _Bilan As EtatCompteEleveur
        ''' <summary>
        ''' Supplies the organisation label and the title printed on every page, as well as the
        ''' organisation code used to select _Bilan.
        ''' </summary>
        Private ReadOnly _TypCot As TypeCotisation

        'Nombre de lignes par page
        Private Const _MaxLigneParPage As Integer = 24
        ''' <summary>
        ''' Height of the title band at the top of each page; the table header row starts right
        ''' below it.
        ''' </summary>
        Private Const _HEntetePage As Single = 50
        ''' <summary>
        ''' Height of one table row, used for the header row, for each invoice row and for each
        ''' recap row. The recap's top band uses half of it (13.5).
        ''' </summary>
        Private Const _HLigne As Single = 27

#Region "Constructeurs"

        Sub New(typCot As TypeCotisation, factures As FactureCollection, imprimante As String, iNombreCopies As Integer)
            ' The margins are 40 on every side. All drawing below starts at 0 and uses
            ' MarginBounds.Width as the right edge.
            MyBase.New("Liste cotisation", True, 20, New Drawing.Printing.Margins(40, 40, 40, 40), imprimante, iNombreCopies)

            ArgumentNullException.ThrowIfNull(typCot, NameOf(typCot))
            ArgumentNullException.ThrowIfNull(factures, NameOf(factures))

            _Factures = factures
            _TypCot = typCot
            ' An empty collection skips the organisation check and leaves _Bilan unset;
            ' CheckDataIsValid then reports that there is nothing to print.
            If factures.Count <> 0 Then
                Dim bils As EtatCompteEleveurDictionary = factures.EtatCompte
                ' EtatCompte groups the invoices' account state by organisation code. Anything
                ' other than a single entry keyed by this type's CodeOrganisme means the invoices
                ' mix organisations or don't match the type, and construction fails.
                If (bils.Count <> 1) OrElse (Not bils.ContainsKey(_TypCot.CodeOrganisme)) Then Throw New InvalidOperationException("Les factures de cette liste sont issues de plusieurs organismes ou l'organisme relatif à ces factures n'est pas présent dans le bilan final, ce qui n'est pas normal.")

                _Bilan = bils(_TypCot.CodeOrganisme)
            End If
        End Sub

#End Region

#Region "Propriétés"

#End Region

#Region "Méthodes"

        Protected Overrides Function CheckDataIsValid() As Boolean
            If _Factures Is Nothing OrElse _Factures.Count = 0 Then
                MyBase.PromptInfoNoElement()
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Counts the full pages of 24 rows plus one for the remainder, then adds one more page
        ''' when fewer than 5 row slots stay free on the last table page, so the recap gets a page
        ''' of its own. For example, 21 invoices give 0+1 = 1 page, and 24-21 = 3 &lt; 5, so the
        ''' result is 2. With 50 invoices the count is 2+1 = 3 pages with 22 slots free, so it stays
        ''' 3. An exact multiple such as 24 also gives 2 pages, the second holding only the recap.
        ''' </summary>
        Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Integer
            Dim nbpg As Integer
            Dim modulo As Integer = _Factures.Count Mod _MaxLigneParPage

            nbpg = (_Factures.Count \ _MaxLigneParPage) + 1

            If _MaxLigneParPage - modulo < 5 Then nbpg += 1

            Return nbpg
        End Function

        ''' <summary>
        ''' No setup is needed before printing or when page settings are queried, so these overrides
        ''' do nothing.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginPrint(e As Drawing.Printing.PrintEventArgs)
        End Sub

        Protected Overrides Sub OnDocumentQueryPageSettings(e As Drawing.Printing.QueryPageSettingsEventArgs)
        End Sub

        Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            ' Zero-based index of this page's first invoice; page 3 starts at (3-1)*24 = 48.
            Dim debut As Integer = (MyBase.CurrentPageNumber - 1) * _MaxLigneParPage
            ' Ends as the top of the last row drawn, or stays 0 when the page has no rows.
            ' PrintRecap is placed relative to this value.
            Dim yPos As Single = 0
            ' One-based row counter on the page: row n sits at 50 + n*27 and shows invoice debut +
            ' n - 1. After the loop it is one more than the number of rows drawn.
            Dim nbLigneEntete As Integer = 1

            'Print the content of the page.
            Using fEntete As New Drawing.Font("Arial", 10.0F, Drawing.FontStyle.Bold Or Drawing.FontStyle.Underline, Drawing.GraphicsUnit.Point),
                          fTitre As New Drawing.Font("Arial", 18.0F, Drawing.FontStyle.Bold Or Drawing.FontStyle.Underline Or Drawing.FontStyle.Italic, Drawing.GraphicsUnit.Point)

                ' The organisation name (top-left) and the contribution-type title (centred) share
                ' the same 50-high band. This band is drawn on every page, including a page that
                ' holds only the recap.
                MyBase.DrawString(_TypCot.Organisme.LibelleLong,
                                  fEntete, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(0, 0, e.MarginBounds.Width, _HEntetePage),
                                  MyBase.TxtAlignTopLeft)
                MyBase.DrawString(_TypCot.Libelle,
                                  fTitre, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(0, 0, e.MarginBounds.Width, _HEntetePage),
                                  MyBase.TxtAlignMiddleCenter)

            End Using

            ' True when at least one invoice is left for this page. Otherwise the header and table
            ' are skipped, and the page carries only the title, the footer and the recap.
            If _Factures.Count >= debut + nbLigneEntete Then
                Using fInfo As New Drawing.Font("Arial", 8.0F, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point),
                          fSimple As New Drawing.Font("Arial", 8.0F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)

                    ' Grey background for the header row, from 50 to 77.
                    MyBase.FillRectangle(Drawing.Brushes.LightGray,
                                         New Drawing.RectangleF(0.0F, _HEntetePage, e.MarginBounds.Width, _HLigne))

                    '1ère ligne
                    MyBase.DrawLine(Drawing.Pens.Black, 0.0F, _HEntetePage, e.MarginBounds.Width, _HEntetePage)
                    '2ème ligne
                    MyBase.DrawLine(Drawing.Pens.Black, 0.0F, _HEntetePage + _HLigne + _HLigne, e.MarginBounds.Width, _HEntetePage + _HLigne + _HLigne)
                    'Séparation verticale
                    MyBase.DrawLine(Drawing.Pens.Black, 0.0F, _HEntetePage, 0.0F, _HEntetePage + _HLigne + _HLigne)   'N° Ordre
                    ' The left columns are placed by running sums of the widths 50, 80, 189, 199
                    ' and 50, giving edges at 0, 50, 130, 319, 518 and 568. The right columns are
                    ' measured back from MarginBounds.Width by 280, 160 and 60. These separators
                    ' run from 50 to 104, covering the header and the first data row.
                    MyBase.DrawLine(Drawing.Pens.Black, 50.0F, _HEntetePage, 50.0F, _HEntetePage + _HLigne + _HLigne)   'N° cheptel
                    MyBase.DrawLine(Drawing.Pens.Black, 50 + 80.0F, _HEntetePage, 50 + 80.0F, _HEntetePage + _HLigne + _HLigne)  'Nom & Prénom
                    MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189.0F, _HEntetePage, 50 + 80 + 189.0F, _HEntetePage + _HLigne + _HLigne)    'Adresse
                    MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189 + 199.0F, _HEntetePage, 50 + 80 + 189 + 199.0F, _HEntetePage + _HLigne + _HLigne)    'CP
                    MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189 + 199 + 50.0F, _HEntetePage, 50 + 80 + 189 + 199 + 50.0F, _HEntetePage + _HLigne + _HLigne)    'Commune
                    MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 280.0F, _HEntetePage, e.MarginBounds.Width - 280.0F, _HEntetePage + _HLigne + _HLigne)   'Montant
                    MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 160.0F, _HEntetePage, e.MarginBounds.Width - 160.0F, _HEntetePage + _HLigne + _HLigne)   'Paye par
                    MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 60.0F, _HEntetePage, e.MarginBounds.Width - 60.0F, _HEntetePage + _HLigne + _HLigne)   'N° de titre
                    MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width, _HEntetePage, e.MarginBounds.Width, _HEntetePage + _HLigne + _HLigne)
                    ' The header captions use the same x positions and widths as the data cells
                    ' below. A column change therefore has to be made in the caption, separator
                    ' and cell calls together.
                    MyBase.DrawString("N° Ordre",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(0.0F, _HEntetePage, 50.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("N° Cheptel",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(50.0F, _HEntetePage, 80.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Nom",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(50.0F + 80.0F, _HEntetePage, 189.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Adresse",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(50.0F + 80 + 189, _HEntetePage, 199.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Code Postal",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(50.0F + 80 + 189 + 199.0F, _HEntetePage, 50.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Commune",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(50.0F + 80 + 189 + 199 + 50.0F, _HEntetePage, 189.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    ' Total TTC and Statut sit at Width-280 and Width-220, each 60 wide, within
                    ' the span between the Width-280 and Width-160 separators.
                    MyBase.DrawString("Total TTC",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 280.0F, _HEntetePage, 60.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Statut",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 220.0F, _HEntetePage, 60.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("Paye par",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 160.0F, _HEntetePage, 100.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)
                    MyBase.DrawString("N° Titre",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 60.0F, _HEntetePage, 50.0F, _HLigne),
                               MyBase.TxtAlignMiddleCenter)

                    Dim modePaiement As String = String.Empty
                    ' Stops after 24 rows or when the collection runs out, whichever comes first.
                    ' On page 2 with 30 invoices, debut is 24 and rows 1 to 6 show indexes 24 to
                    ' 29.
                    While nbLigneEntete <= _MaxLigneParPage And _Factures.Count >= debut + nbLigneEntete
                        Dim f As Facture = _Factures(debut + nbLigneEntete - 1)

                        modePaiement = f.LibelleModePaiement

                        ' Row 1 starts at 50 + 27 = 77, right under the header row; row 24 starts
                        ' at 50 + 648 = 698 and ends at 725.
                        yPos = _HEntetePage + nbLigneEntete * _HLigne
                        MyBase.DrawLine(Drawing.Pens.Black, 0.0F, yPos, 0.0F, yPos + _HLigne)   'N° Ordre
                        MyBase.DrawLine(Drawing.Pens.Black, 50.0F, yPos, 50.0F, yPos + _HLigne)   'N° cheptel
                        MyBase.DrawLine(Drawing.Pens.Black, 50 + 80.0F, yPos, 50 + 80.0F, yPos + _HLigne)  'Nom & Prénom
                        MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189.0F, yPos, 50 + 80 + 189.0F, yPos + _HLigne)    'Adresse
                        MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189 + 199.0F, yPos, 50 + 80 + 189 + 199.0F, yPos + _HLigne)    'CP
                        MyBase.DrawLine(Drawing.Pens.Black, 50 + 80 + 189 + 199 + 50.0F, yPos, 50 + 80 + 189 + 199 + 50.0F, yPos + _HLigne)    'Commune
                        MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 280.0F, yPos, e.MarginBounds.Width - 280.0F, yPos + _HLigne)   'Montant
                        MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 160.0F, yPos, e.MarginBounds.Width - 160.0F, yPos + _HLigne)   'Paye par
                        MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 60.0F, yPos, e.MarginBounds.Width - 60.0F, yPos + _HLigne)   'N° de titre
                        MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width, yPos, e.MarginBounds.Width, yPos + _HLigne)
                        'Ligne de bas de page
                        MyBase.DrawLine(Drawing.Pens.Black, 0.0F, yPos + _HLigne, e.MarginBounds.Width, yPos + _HLigne)

                        ' Each cell starts one unit below the row line and is one unit shorter, so
                        ' the text stays off the grid line.
                        MyBase.DrawString(f.NumeroOrdre.ToNumberFixedString(4),
                                   fInfo, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(0.0F, yPos + 1, 50.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(f.Tiers.FormattedNumeroTiers,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(50.0F, yPos + 1, 80.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(f.Destinataire1.Trim,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(50.0F + 80.0F, yPos + 1, 189.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(f.AdresseSeuleFormatted,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(50.0F + 80 + 189, yPos + 1, 199.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(f.CodePostal,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(50.0F + 80 + 189 + 199.0F, yPos + 1, 50.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(f.Commune,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(50.0F + 80 + 189 + 199 + 50.0F, yPos + 1, 189.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        ' Amounts are right-aligned, unlike the other cells.
                        MyBase.DrawString(f.Net.Ttc.ToCurrencyString(2),
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(e.MarginBounds.Width - 280.0F, yPos + 1, 60.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleRight)
                        MyBase.DrawString(f.LibelleStatutCourt,
                                   fInfo, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(e.MarginBounds.Width - 220.0F, yPos + 1, 60.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        MyBase.DrawString(modePaiement,
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(e.MarginBounds.Width - 160.0F, yPos + 1, 100.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)
                        ' The title number is drawn only when DateTitre differs from
                        ' DateOnly.MinValue; otherwise the cell stays blank.
                        If f.DateTitre <> DateOnly.MinValue Then MyBase.DrawString(f.NumeroTitre.ToNumberFixedString(7),
                                   fSimple, Drawing.Brushes.Black,
                                   New Drawing.RectangleF(e.MarginBounds.Width - 60.0F, yPos + 1, 50.0F, _HLigne - 1),
                                   MyBase.TxtAlignMiddleCenter)

                        nbLigneEntete += 1
                    End While
                End Using
            End If

            ' The footer is drawn on every page before deciding whether another page follows.
            MyBase.PrintBasDePage(e)

            ' At this point nbLigneEntete is the number of rows drawn plus one. With 30 invoices,
            ' page 1 ends at 25, and since 30 > 25 it requests page 2.
            If _Factures.Count > debut + nbLigneEntete Then
                e.HasMorePages = True
                Exit Sub
            Else
                ' With no rows left, the recap is printed only on the page numbered TotalPages;
                ' any earlier page asks for one more page. This is how the extra page from
                ' InternalCalculNombrePages ends up holding only the recap. For example, with 21
                ' invoices, page 1 is not page 2 of 2, so it sets HasMorePages, and page 2 draws
                ' the recap at 0 + 54.
                If MyBase.CurrentPageNumber = MyBase.TotalPages Then
                    ' 54 is two row heights, which leaves one empty row between the bottom of the
                    ' last invoice row (yPos + 27) and the recap. After 10 rows, yPos is 320 and
                    ' the recap starts at 374.
                    PrintRecap(e, yPos + 54)
                Else
                    e.HasMorePages = True
                End If
            End If
        End Sub

        Protected Overrides Sub OnDocumentEndPrint(e As Drawing.Printing.PrintEventArgs)
        End Sub

        ''' <summary>
        ''' Draws a four-row block at the right edge. The top band is split into a 13.5-high TOTAL
        ''' caption and a 13.5-high sub-header (Nb Cot., Somme). Below it come the rows Payé, Impayé
        ''' and Total, with their labels in a grey 100-wide column to the left. All figures come
        ''' from _Bilan rather than from the printed rows, so _Bilan must be set, which is the case
        ''' whenever the list is not empty.
        ''' </summary>
        Private Sub PrintRecap(ByRef e As GallaTor.Objets.Editions.EtatPrintPageEventArgs, yPos As Single)
            Using fInfo As New Drawing.Font("Arial", 8.0F, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point),
                  fSimple As New Drawing.Font("Arial", 8.0F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)

                ' Grey fills for the 280-wide header band and for the label column from Width-380
                ' to Width-280 across the three data rows.
                MyBase.FillRectangle(Drawing.Brushes.LightGray, New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos, 280, _HLigne))
                MyBase.FillRectangle(Drawing.Brushes.LightGray, New Drawing.RectangleF(e.MarginBounds.Width - 380, yPos + _HLigne, 100, _HLigne + _HLigne + _HLigne))

                '**Lignes de séparation**
                '**Entête**
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 280, yPos, e.MarginBounds.Width, yPos)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 280, yPos + 13.5F, e.MarginBounds.Width, yPos + 13.5F)
                '**Colonnes**
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 380, yPos + _HLigne, e.MarginBounds.Width, yPos + _HLigne)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne, e.MarginBounds.Width, yPos + _HLigne + _HLigne)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne + _HLigne, e.MarginBounds.Width, yPos + _HLigne + _HLigne + _HLigne)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne + _HLigne + _HLigne, e.MarginBounds.Width, yPos + _HLigne + _HLigne + _HLigne + _HLigne)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 380, yPos + _HLigne, e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne + _HLigne + _HLigne)
                'Bas de la page
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 280, yPos, e.MarginBounds.Width - 280, yPos + _HLigne + _HLigne + _HLigne + _HLigne)
                ' Separates the count column (Width-280 to Width-200, 80 wide) from the sum column
                ' starting at Width-200. It starts at yPos + 13.5 so that the TOTAL caption spans
                ' both columns.
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width - 200, yPos + 13.5F, e.MarginBounds.Width - 200, yPos + _HLigne + _HLigne + _HLigne + _HLigne)
                MyBase.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width, yPos, e.MarginBounds.Width, yPos + _HLigne + _HLigne + _HLigne + _HLigne)

                MyBase.DrawString("TOTAL",
                                  fInfo, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos, 280, 13.5F),
                                  MyBase.TxtAlignMiddleCenter)

                MyBase.DrawString("Payé",
                                  fInfo, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(e.MarginBounds.Width - 380, yPos + _HLigne, 100, _HLigne),
                                  MyBase.TxtAlignMiddleCenter)
                MyBase.DrawString("Impayé",
                                  fInfo, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne, 100, _HLigne),
                                  MyBase.TxtAlignMiddleCenter)
                MyBase.DrawString("Total",
                                  fInfo, Drawing.Brushes.Black,
                                  New Drawing.RectangleF(e.MarginBounds.Width - 380, yPos + _HLigne + _HLigne + _HLigne, 100, _HLigne),
                                  MyBase.TxtAlignMiddleCenter)

                MyBase.DrawString("Nb Cot.",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos + 13.5F, 80, 13.5F),
                               MyBase.TxtAlignMiddleCenter)
                MyBase.DrawString(_Bilan.NombreFacturePaye.ToNumberString,
                           fSimple, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos + _HLigne, 80, _HLigne),
                           MyBase.TxtAlignMiddleCenter)
                ' The unpaid count merges invoices marked unpaid with those still waiting
                ' (NombreFactureAttente).
                MyBase.DrawString((_Bilan.NombreFactureImpaye + _Bilan.NombreFactureAttente).ToNumberString,
                           fSimple, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos + _HLigne + _HLigne, 80, _HLigne),
                           MyBase.TxtAlignMiddleCenter)
                ' The Total row is bold and shows the bilan's own NombreFactureTotal, not the sum
                ' of the two rows above.
                MyBase.DrawString((_Bilan.NombreFactureTotal).ToNumberString,
                           fInfo, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 280, yPos + _HLigne + _HLigne + _HLigne, 80, _HLigne),
                           MyBase.TxtAlignMiddleCenter)
                MyBase.DrawString("Somme",
                               fInfo, Drawing.Brushes.Black,
                               New Drawing.RectangleF(e.MarginBounds.Width - 200, yPos + 13.5F, 120, 13.5F),
                               MyBase.TxtAlignMiddleCenter)
                MyBase.DrawString(_Bilan.SommePaye.ToCurrencyString(2),
                           fSimple, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 200, yPos + _HLigne, 120, _HLigne),
                           MyBase.TxtAlignMiddleRight)
                ' The unpaid sum likewise adds SommeAttente to SommeImpaye. Sums are right-aligned
                ' in a 120-wide cell.
                MyBase.DrawString((_Bilan.SommeImpaye + _Bilan.SommeAttente).ToCurrencyString(2),
                           fSimple, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 200, yPos + _HLigne + _HLigne, 120, _HLigne),
                           MyBase.TxtAlignMiddleRight)
                MyBase.DrawString((_Bilan.SommeTotal).ToCurrencyString(2),
                           fInfo, Drawing.Brushes.Black,
                           New Drawing.RectangleF(e.MarginBounds.Width - 200, yPos + _HLigne + _HLigne + _HLigne, 120, _HLigne),
                           MyBase.TxtAlignMiddleRight)
            End Using
        End Sub
#End Region

    End Class

End Namespace
