' Prints a table of one contribution type's invoices, 24 rows per page, and adds a paid/unpaid
' summary box on the last page. The constructor requires that the invoice collection's account
' state holds exactly one organisation, the contribution type's own, and keeps that entry for the
' summary. CheckDataIsValid rejects an empty list and InternalCalculNombrePages sizes the
' document. OnDocumentPrintPage then draws each page: the title band, a grid of invoices picked by
' page number, and the footer. The page count and the print handler must agree, because the
' summary is drawn only on the page whose number equals TotalPages.
Imports System.Drawing
Imports System.Drawing.Printing

Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Etats


  Public Class ListeCotisationCompta
    Inherits BaseEtat
#Region " Fields "
    Private ReadOnly _Factures As FactureCollection
    ''' <summary>
    ''' Account state of the contribution type's organisation; only the recap reads it.
    ''' </summary>
    Private ReadOnly _Etat As EtatCompteEleveur
    Private ReadOnly _TypCot As TypeCotisation
    ''' <summary>
    ''' Previous version; when it is Nothing the header shows an initial version and NewVersion is
    ''' not read.
    ''' </summary>
    Private ReadOnly _OldVersion As VersionListeCompta
    Private ReadOnly _NewVersion As VersionListeCompta

    ''' <summary>
    ''' Rows per page, and also the stride that maps a page number to its first invoice index.
    ''' </summary>
    Private Const _MaxLigneParPage As Integer = 24
    ''' <summary>
    ''' Height of the title band; the table header row starts at this y.
    ''' </summary>
    Private Const _HEntetePage As Single = 50
    ''' <summary>
    ''' Height of every table row: the header row spans 50 to 77, and detail row n starts at 50 + n
    ''' × 27.
    ''' </summary>
    Private Const _HLigne As Single = 27
#End Region

#Region " Constructors "
    Public Sub New(ByVal typCotis As TypeCotisation, ByVal factures As FactureCollection, ByVal imprimante As String,
            ByVal oldVersion As VersionListeCompta, ByVal newVersion As VersionListeCompta)
      ' The Margins from System.Drawing.Printing set 40 hundredths of an inch on each side.
      MyBase.New("Liste cotisation", True, 20, New Margins(40, 40, 40, 40), imprimante, 1)
      If typCotis Is Nothing Then Throw New ArgumentNullException(NameOf(typCotis))
      If factures Is Nothing Then Throw New ArgumentNullException(NameOf(factures))

      Me._Factures = factures
      Me._TypCot = typCotis

      With factures.EtatCompte
        ' Exactly one organisation must appear in the collection's account state, and it must be
        ' the contribution type's own. A list that mixes organisations, or whose organisation is
        ' absent, is refused at construction rather than at print time.
        If .Count <> 1 OrElse Not .ContainsKey(Me._TypCot.CodeOrganisme) Then Throw New InvalidOperationException("Les factures de cette liste sont issues de plusieurs organismes ou l'organisme relatif à ces factures n'est pas présent dans le bilan final, ce qui n'est pas normal.")
        Me._Etat = .Item(Me._TypCot.CodeOrganisme)
      End With

      Me._OldVersion = oldVersion
      Me._NewVersion = newVersion
    End Sub
#End Region ' Constructors

#Region " Event handlers "
    ''' <summary>
    ''' Stops printing with an information prompt when there is no invoice to list.
    ''' </summary>
    Protected Overrides Function CheckDataIsValid() As Boolean
      If Me._Factures Is Nothing OrElse Me._Factures.Count = 0 Then
        Me.PromptInfoNoElement()
        Return False
      End If

      Return True
    End Function

    Protected Overrides Function InternalCalculNombrePages(ByVal e As EtatPrintPageEventArgs) As Integer
      'Calcul le nombre de page requis pour imprimer le document.
      Const maxLigne As Integer = _MaxLigneParPage

      Dim delta As Integer = Me._Factures.Count Mod maxLigne
      ' Integer division plus one. For example, 30 invoices give 2 pages, and an exact multiple
      ' such as 24 also gives 2, the second holding no rows.
      Dim pageCount = (Me._Factures.Count \ maxLigne) + 1

      ' A last page that would keep fewer than five free rows gets an extra page, which receives
      ' no rows and only the recap. Example: 45 invoices give delta 21 and 45 \ 24 + 1 = 2, and 24
      ' − 21 = 3 < 5 raises this to 3.
      If maxLigne - delta < 5 Then pageCount += 1

      Return pageCount
    End Function

    Protected Overrides Sub OnDocumentBeginPrint(ByVal e As PrintEventArgs)
    End Sub

    Protected Overrides Sub OnDocumentQueryPageSettings(ByVal e As QueryPageSettingsEventArgs)
    End Sub

    Protected Overrides Sub OnDocumentPrintPage(ByVal e As EtatPrintPageEventArgs)
      If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))

      Const maxLigne As Integer = _MaxLigneParPage
      Const hEntetePage As Single = _HEntetePage
      Const hLigne As Single = _HLigne
      ' Zero-based index of the first invoice on this page; page 3 starts at invoice 48.
      Dim index As Integer = (Me.CurrentPageNumber - 1) * maxLigne
      ' Top of the last detail row drawn. It stays 0 on a page without rows, which places the
      ' recap at 54.
      Dim y As Single = 0
      ' One-based row number within the page; after the loop it is one past the number of rows
      ' drawn.
      Dim lineCount As Integer = 1

      'Calcul le template de la page.
      Using fontUnderlinedHeader10 As New Font("Arial", 10, FontStyle.Bold Or FontStyle.Underline, GraphicsUnit.Point)
        Using fontTitle18 As New Font("Arial", 18, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline, GraphicsUnit.Point)
          Using fontBoldPageHeader12 As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
            Using fontItalicPageHeader10 As New Font("Arial", 10, FontStyle.Italic, GraphicsUnit.Point)
              Me.DrawString(Me._TypCot.Organisme.LibelleLong, fontUnderlinedHeader10, Brushes.Black,
                  New RectangleF(0, 0, e.MarginBounds.Width, hEntetePage), TxtAlignTopLeft)
              Me.DrawString(Me._TypCot.Libelle, fontTitle18, Brushes.Black,
                  New RectangleF(0, 0, e.MarginBounds.Width, hEntetePage), TxtAlignMiddleCenter)

              Dim versionNumber As String, versionInfo As String

              ' With a previous version, the header shows the new number and the version it
              ' replaces, with the old edition's date and time on a second line. NewVersion must
              ' then be non-null.
              If Me._OldVersion Is Nothing Then
                versionNumber = "Version initiale"
                versionInfo = String.Empty
              Else
                versionNumber = "Version n°" & Me._NewVersion.NumeroVersion.ToNumberString()
                versionInfo = "Annule et remplace la version n°" & Me._OldVersion.NumeroVersion.ToNumberString() &
                    Environment.NewLine & "du " & Me._OldVersion.DateEditionVersion.ToShortDateString() & " " &
                    Me._OldVersion.DateEditionVersion.ToLongTimeString()
              End If

              ' The version number fills the top 15 units at the right and its detail the 35
              ' below, together matching the 50-unit title band.
              Me.DrawString(versionNumber, fontBoldPageHeader12, Brushes.Black,
                  New RectangleF(0, 0, e.MarginBounds.Width, 15), TxtAlignMiddleRight)
              Me.DrawString(versionInfo, fontItalicPageHeader10, Brushes.Black,
                  New RectangleF(0, 15, e.MarginBounds.Width, 35), TxtAlignMiddleRight)
            End Using
          End Using
        End Using
      End Using

      'Tableau principal

      If Me._Factures.Count >= index + lineCount Then
        ' The table is drawn only when at least one invoice remains for this page, so the extra
        ' recap-only page skips it.
        Me.FillRectangle(Brushes.LightGray, New RectangleF(0, hEntetePage, e.MarginBounds.Width, hLigne))

        Me.DrawLine(Pens.Black, 0, hEntetePage, e.MarginBounds.Width, hEntetePage)
        ' 77 is the bottom of the header row, hEntetePage + hLigne.
        Me.DrawLine(Pens.Black, 0, 77, e.MarginBounds.Width, 77)

        ' Column borders sit at x = 0, 50, 130, 319, 518, 568, 757, 817, 937, 1037 and the right
        ' margin. The header cells and every detail row reuse these positions and widths, so
        ' moving a column means changing all three places.
        Me.DrawLine(Pens.Black, 0, hEntetePage, 0, 77)
        Me.DrawLine(Pens.Black, 50, hEntetePage, 50, 77)
        Me.DrawLine(Pens.Black, 130, hEntetePage, 130, 77)
        Me.DrawLine(Pens.Black, 319, hEntetePage, 319, 77)
        Me.DrawLine(Pens.Black, 518, hEntetePage, 518, 77)
        Me.DrawLine(Pens.Black, 568, hEntetePage, 568, 77)
        Me.DrawLine(Pens.Black, 757, hEntetePage, 757, 77)
        Me.DrawLine(Pens.Black, 817, hEntetePage, 817, 77)
        Me.DrawLine(Pens.Black, 937, hEntetePage, 937, 77)
        Me.DrawLine(Pens.Black, 1037, hEntetePage, 1037, 77)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width, hEntetePage, e.MarginBounds.Width, 77)

        Using fontHeaderBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point),
              fontDetailRegular8 As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)

          Me.DrawString("N° Ordre", fontHeaderBold8, Brushes.Black,
              New RectangleF(0, hEntetePage, 50, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("N° Cheptel", fontHeaderBold8, Brushes.Black,
              New RectangleF(50, hEntetePage, 80, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Nom", fontHeaderBold8, Brushes.Black,
              New RectangleF(130, hEntetePage, 189, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Adresse", fontHeaderBold8, Brushes.Black,
              New RectangleF(319, hEntetePage, 199, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Code Postal", fontHeaderBold8, Brushes.Black,
              New RectangleF(518, hEntetePage, 50, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Commune", fontHeaderBold8, Brushes.Black,
              New RectangleF(568, hEntetePage, 189, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Total", fontHeaderBold8, Brushes.Black,
              New RectangleF(757, hEntetePage, 60, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Statut", fontHeaderBold8, Brushes.Black,
              New RectangleF(817, hEntetePage, 120, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("Paye par", fontHeaderBold8, Brushes.Black,
              New RectangleF(937, hEntetePage, 100, hLigne), TxtAlignMiddleCenter)
          Me.DrawString("N° Titre", fontHeaderBold8, Brushes.Black,
              New RectangleF(1037, hEntetePage, 50, hLigne), TxtAlignMiddleCenter)

          Dim modePmt As String = String.Empty

          ' Draws up to 24 rows and stops at the collection's last invoice.
          Do While lineCount <= maxLigne And Me._Factures.Count >= (index + lineCount)
            ' Maps the page row to the collection index; row 1 of page 2 is item 24.
            Dim f As Facture = Me._Factures.Item(index + lineCount - 1)
            Dim yDetailEntry As Single, yDetailEntry2 As Single

            modePmt = f.LibelleModePaiement
            ' Row n starts n row heights below the title band: row 1 at 77, row 24 at 698.
            yDetailEntry = hEntetePage + (lineCount * hLigne)
            y = yDetailEntry
            yDetailEntry2 = yDetailEntry + hLigne

            Me.DrawLine(Pens.Black, 0, yDetailEntry, 0, yDetailEntry2)
            Me.DrawLine(Pens.Black, 50, yDetailEntry, 50, yDetailEntry2)
            Me.DrawLine(Pens.Black, 130, yDetailEntry, 130, yDetailEntry2)
            Me.DrawLine(Pens.Black, 319, yDetailEntry, 319, yDetailEntry2)
            Me.DrawLine(Pens.Black, 518, yDetailEntry, 518, yDetailEntry2)
            Me.DrawLine(Pens.Black, 568, yDetailEntry, 568, yDetailEntry2)
            Me.DrawLine(Pens.Black, 757, yDetailEntry, 757, yDetailEntry2)
            Me.DrawLine(Pens.Black, 817, yDetailEntry, 817, yDetailEntry2)
            Me.DrawLine(Pens.Black, 937, yDetailEntry, 937, yDetailEntry2)
            Me.DrawLine(Pens.Black, 1037, yDetailEntry, 1037, yDetailEntry2)
            Me.DrawLine(Pens.Black, e.MarginBounds.Width, yDetailEntry, e.MarginBounds.Width, yDetailEntry2)
            ' Each row draws only its own bottom border; its top edge is the previous row's bottom
            ' or the header's.
            Me.DrawLine(Pens.Black, 0, yDetailEntry2, e.MarginBounds.Width, yDetailEntry2)

            ' Text rectangles start 1 unit down and are 26 high, so the text stays inside the
            ' 27-unit cell lines.
            Me.DrawString(f.NumeroOrdre.ToNumberFixedString(4), fontHeaderBold8, Brushes.Black,
                New RectangleF(0, yDetailEntry + 1, 50, 26), TxtAlignMiddleCenter)
            Me.DrawString(f.Tiers.FormattedNumeroTiers, fontDetailRegular8, Brushes.Black,
                New RectangleF(50, yDetailEntry + 1, 80, 26), TxtAlignMiddleCenter)
            Me.DrawString(f.Destinataire1.Trim(), fontDetailRegular8, Brushes.Black,
                New RectangleF(130, yDetailEntry + 1, 189, 26), TxtAlignMiddleCenter)
            Me.DrawString(f.AdresseSeuleFormatted, fontDetailRegular8, Brushes.Black,
                New RectangleF(319, yDetailEntry + 1, 199, 26), TxtAlignMiddleCenter)
            Me.DrawString(f.CodePostal, fontDetailRegular8, Brushes.Black,
                New RectangleF(518, yDetailEntry + 1, 50, 26), TxtAlignMiddleCenter)
            Me.DrawString(f.Commune, fontDetailRegular8, Brushes.Black,
                New RectangleF(568, yDetailEntry + 1, 189, 26), TxtAlignMiddleCenter)
            ' The amount is right-aligned, unlike the other columns.
            Me.DrawString(f.Net.Ttc.ToCurrencyString(2), fontDetailRegular8, Brushes.Black,
                New RectangleF(757, yDetailEntry + 1, 60, 26), TxtAlignMiddleRight)
            Me.DrawString(f.LibelleStatutCourt, fontHeaderBold8, Brushes.Black,
                New RectangleF(817, yDetailEntry + 1, 120, 26), TxtAlignMiddleCenter)
            Me.DrawString(modePmt, fontDetailRegular8, Brushes.Black,
                New RectangleF(937, yDetailEntry + 1, 100, 26), TxtAlignMiddleCenter)
            ' The title number is printed only when DateTitre differs from its default value.
            If f.DateTitre <> Nothing Then
              Me.DrawString(f.NumeroTitre.ToNumberFixedString(7), fontDetailRegular8, Brushes.Black,
                  New RectangleF(1037, yDetailEntry + 1, 50, 26), TxtAlignMiddleCenter)
            End If

            lineCount += 1
          Loop
        End Using
      End If

      ' The footer is printed on every page, before deciding what follows.
      Me.PrintBasDePage(e)

      ' If the collection has more invoices than index + lineCount, rows remain for later pages.
      ' Otherwise the recap goes on the page equal to TotalPages, 54 units below the last row's
      ' top, which leaves one empty row after it. Any earlier page still requests another page so
      ' the recap page is reached. Example: 10 rows leave y = 320 and put the recap at 374.
      If Me._Factures.Count > index + lineCount Then
        e.HasMorePages = True
      ElseIf Me.CurrentPageNumber = Me.TotalPages Then
        Me.PrintRecap(e, y + 54)
      Else
        e.HasMorePages = True
      End If
    End Sub

    ''' <summary>
    ''' Draws a summary grid against the right margin, 240 wide and 108 high, with counts and
    ''' amounts for paid, unpaid and all invoices. Its figures come from the organisation's account
    ''' state, not from the listed invoices.
    ''' </summary>
    Private Sub PrintRecap(ByRef e As EtatPrintPageEventArgs, ByVal yPos As Single)
      Const hLigne As Single = _HLigne

      Using fontHeaderBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point),
            fontDetailRegular8 As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)

        ' Gray fills cover the 140-wide TOTAL cell and the 100-wide label column from yPos + 27
        ' down to yPos + 108.
        Me.FillRectangle(Brushes.LightGray, New RectangleF(e.MarginBounds.Width - 140, yPos, 140, hLigne))
        Me.FillRectangle(Brushes.LightGray, New RectangleF(e.MarginBounds.Width - 240, yPos + hLigne, 100, 81))

        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 140, yPos, e.MarginBounds.Width, yPos)
        ' The TOTAL cell is split at 13.5 into its title and a sub-header line holding Nb Cot. (60
        ' wide) and Somme (80 wide).
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 140, yPos + 13.5F, e.MarginBounds.Width, yPos + 13.5F)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 240, yPos + hLigne, e.MarginBounds.Width, yPos + hLigne)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 240, yPos + 54, e.MarginBounds.Width, yPos + 54)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 240, yPos + 81, e.MarginBounds.Width, yPos + 81)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 240, yPos + 108, e.MarginBounds.Width, yPos + 108)

        ' Vertical borders: the label column starts 240 from the right edge, the data block 140,
        ' and the count/amount split 80.
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 240, yPos + hLigne, e.MarginBounds.Width - 240, yPos + 108)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 140, yPos, e.MarginBounds.Width - 140, yPos + 108)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width - 80, yPos + 13.5F, e.MarginBounds.Width - 80, yPos + 108)
        Me.DrawLine(Pens.Black, e.MarginBounds.Width, yPos, e.MarginBounds.Width, yPos + 108)

        Me.DrawString("TOTAL", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 140, yPos, 140, 13.5F), TxtAlignMiddleCenter)
        Me.DrawString("Payé", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 240, yPos + hLigne, 100, hLigne), TxtAlignMiddleCenter)
        Me.DrawString("Impayé", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 240, yPos + 54, 100, hLigne), TxtAlignMiddleCenter)
        Me.DrawString("Total", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 240, yPos + 81, 100, hLigne), TxtAlignMiddleCenter)
        Me.DrawString("Nb Cot.", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 140, yPos + 13.5F, 60, 13.5F), TxtAlignMiddleCenter)
        Me.DrawString(Me._Etat.NombreFacturePaye.ToNumberString(), fontDetailRegular8,
            Brushes.Black, New RectangleF(e.MarginBounds.Width - 140, yPos + hLigne, 60, hLigne), TxtAlignMiddleCenter)
        ' The unpaid line merges unpaid and pending invoices, both in the count here and in the
        ' amount below.
        Me.DrawString((Me._Etat.NombreFactureImpaye + Me._Etat.NombreFactureAttente).ToNumberString(),
            fontDetailRegular8, Brushes.Black, New RectangleF(e.MarginBounds.Width - 140, yPos + 54, 60, hLigne), TxtAlignMiddleCenter)
        Me.DrawString(Me._Etat.NombreFactureTotal.ToNumberString(), fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 140, yPos + 81, 60, hLigne), TxtAlignMiddleCenter)
        Me.DrawString("Somme", fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 80, yPos + 13.5F, 80, 13.5F), TxtAlignMiddleCenter)
        Me.DrawString(Me._Etat.SommePaye.ToCurrencyString(2), fontDetailRegular8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 80, yPos + hLigne, 80, hLigne), TxtAlignMiddleRight)
        Me.DrawString((Me._Etat.SommeImpaye + Me._Etat.SommeAttente).ToCurrencyString(2), fontDetailRegular8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 80, yPos + 54, 80, hLigne), TxtAlignMiddleRight)
        Me.DrawString(Me._Etat.SommeTotal.ToCurrencyString(2), fontHeaderBold8, Brushes.Black,
            New RectangleF(e.MarginBounds.Width - 80, yPos + 81, 80, hLigne), TxtAlignMiddleRight)
      End Using
    End Sub

    Protected Overrides Sub OnDocumentEndPrint(ByVal e As PrintEventArgs)
    End Sub
#End Region ' Event handlers

  End Class


End Namespace
