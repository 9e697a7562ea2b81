' Writes a cotisation's invoice list to a new Excel workbook through NetOffice automation and
' saves it under the file name given at construction. The constructor only stores the file name,
' the cotisation type and the invoice collection. CreateFile then does all the work in order: it
' starts a hidden Excel, adds a workbook and takes its first sheet, writes a header row and then
' one row per invoice, draws borders, autofits the columns, saves, and closes the workbook.
' Progress, status text and cursor go through the inherited BaseUIModel helpers while the rows are
' written.
Imports System.Runtime.InteropServices
Imports GallaTor.UI.Core.UserMessage
Imports Lordaren.Facturation.Objets
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums

Namespace Facturation.Process.Export

    ''' <summary>
    ''' <c>CotisationListeComptaVersXls</c> représente un processus 
    ''' d'écriture de la liste des factures d'une cotisation 
    ''' dans un fichier Excel. 
    ''' </summary>
    Public NotInheritable Class CotisationListeComptaVersXls
        Inherits GallaTor.UI.Core.BaseUIModel

        ''' <summary>
        ''' Invoices to export, in the collection's enumeration order; each one becomes one sheet
        ''' row below the header.
        ''' </summary>
        Private ReadOnly _Factures As FactureCollection
        Private ReadOnly _NomFichier As String
        Private ReadOnly _TypeCotis As TypeCotisation


        ' ------------------------------------------------------------------------
        '   Constructeur public par défaut.
        ' ------------------------------------------------------------------------
#Region " Constructeur public par défaut "

        Public Sub New(nomFichier As String, typeCotis As TypeCotisation, factures As FactureCollection)
            _NomFichier = nomFichier
            _TypeCotis = typeCotis
            _Factures = factures
        End Sub

#End Region

        ' ------------------------------------------------------------------------
        '   Méthode(s) Public(s)
        ' ------------------------------------------------------------------------
#Region "Méthode Public"

        ''' <summary>
        ''' Crée le fichier depuis la liste de <see cref="Facture"/>
        ''' </summary>
        Public Function CreateFile() As Boolean

            ' The Using block disposes the Excel application wrapper at its end, after the
            ' workbook has been closed below.
            Using objAppExcel As New Application

                Dim objWorkBook As Workbook = Nothing
                Dim objWorkSheet As Worksheet = Nothing

                objAppExcel.Visible = False
                ' With alerts off, SaveAs does not ask before overwriting an existing file, and
                ' the close below does not ask to save.
                objAppExcel.DisplayAlerts = False

                ' Initialisation des objets Excel. -------------------------------------------
                Try

                    objWorkBook = objAppExcel.Workbooks.Add

                Catch ex As COMException
                    MessageCritical("Erreur de chargement !", "Excel n'a pas pu ouvrir un nouveau classeur.")

                    ' On a COM failure a critical message is shown and control jumps straight to
                    ' the release section, skipping the writing and saving.
                    GoTo LiberationObjets
                End Try

                Try

                    ' Excel collections are 1-based, so item 1 is the first sheet of the new
                    ' workbook.
                    objWorkSheet = DirectCast(objWorkBook.Worksheets.Item(1), Worksheet)

                Catch ex As COMException
                    MessageCritical("Erreur de chargement !", "Aucune feuille de calcul ne peut être chargée.")

                    GoTo LiberationObjets
                End Try

                ' Ecriture du fichier --------------------------------------------------------
                CursorSetHourglass()
                StatusSetInfo(GallaTor.UI.Core.FormIcons.Import, "Ecriture du fichier Excel ...")
                ' One step per invoice plus one: with 3 invoices the maximum is 4, while the loop
                ' reports 1, 2 and 3.
                ProgressBarInitialize(_Factures.Count + 1)

                ' One instant supplies both the date and the time in the sheet name. Slashes
                ' become dashes and colons become h because Excel rejects those characters in
                ' sheet names, e.g. a time of 14:05 appears as 14h05.
                Dim dNow As DateTime = Date.Now

                ' Titre de la feuillle.
                objWorkSheet.Name = "Cotis. " &
                                    _TypeCotis.LibelleCampagne &
                                    " | " & dNow.ToShortDateString.Replace("/", "-") &
                                    " " & dNow.ToShortTimeString.Replace(":", "h")

                ' Création de l'entête.
                Dim row As Integer = 1

                ' Entête des colonnes.
                objWorkSheet.Cells(row, 1).Value2 = "N° Ordre"
                objWorkSheet.Cells(row, 2).Value2 = "N° Cheptel"
                objWorkSheet.Cells(row, 3).Value2 = "Destinataire1"
                objWorkSheet.Cells(row, 4).Value2 = "Destinataire2"
                objWorkSheet.Cells(row, 5).Value2 = "Compl.Adresse"
                objWorkSheet.Cells(row, 6).Value2 = "Adresse"
                objWorkSheet.Cells(row, 7).Value2 = "Dist. Speciale"
                objWorkSheet.Cells(row, 8).Value2 = "C. Postal"
                objWorkSheet.Cells(row, 9).Value2 = "Commune"
                objWorkSheet.Cells(row, 10).Value2 = "Total"
                objWorkSheet.Cells(row, 11).Value2 = "Statut"
                objWorkSheet.Cells(row, 12).Value2 = "Payé par"
                objWorkSheet.Cells(row, 13).Value2 = "Date"
                objWorkSheet.Cells(row, 14).Value2 = "N° Titre"

                ' Ecriture du fichier.
                For Each f As Facture In _Factures

                    ' Reports the current row before moving down; the first invoice reports 1
                    ' because the header occupies row 1.
                    ProgressBarSetValue(row)

                    row += 1
                    ' The leading apostrophe makes Excel keep the value as text. The same prefix
                    ' on the postal code and title number means a code like 01000 keeps its
                    ' leading zero instead of becoming 1000.
                    objWorkSheet.Cells(row, 1).Value2 = "'" & f.LibelleNumeroOrdre
                    objWorkSheet.Cells(row, 2).Value2 = f.NumeroTiers.Numero

                    objWorkSheet.Cells(row, 3).Value2 = f.Destinataire1
                    objWorkSheet.Cells(row, 4).Value2 = f.Destinataire2
                    objWorkSheet.Cells(row, 5).Value2 = f.ComplementAdresse
                    objWorkSheet.Cells(row, 6).Value2 = f.AdresseVoie
                    objWorkSheet.Cells(row, 7).Value2 = f.DistributionSpeciale
                    objWorkSheet.Cells(row, 8).Value2 = "'" & f.CodePostal
                    objWorkSheet.Cells(row, 9).Value2 = f.Commune

                    objWorkSheet.Cells(row, 10).Value2 = f.MontantTotal
                    ' The amount is written as a number so the column stays numeric; the format
                    ' shows two decimals with digit grouping, followed by a currency sign.
                    objWorkSheet.Cells(row, 10).NumberFormat = "#,##0.00 $"

                    objWorkSheet.Cells(row, 11).Value2 = f.LibelleStatutCourt
                    objWorkSheet.Cells(row, 12).Value2 = f.LibelleModePaiement
                    ' The title date, like the title number, is written only when a title is set.
                    If f.DateTitre <> DateOnly.MinValue Then objWorkSheet.Cells(row, 13).Value2 = f.DateTitre
                    ' The date format is set even on rows where no title date was written, and
                    ' those cells stay empty.
                    objWorkSheet.Cells(row, 13).NumberFormat = "dd/mm/yyyy"
                    objWorkSheet.Cells(row, 14).Value2 = "'" & f.LibelleNumeroTitre

                Next

                ' Mise en forme "borders"
                With objWorkSheet.Range(objWorkSheet.Cells(1, 1), objWorkSheet.Cells(row, 14))
                    ' The range spans the header to the last written row, so 3 invoices give
                    ' A1:N4; with an empty collection only the header row A1:N1 gets borders.
                    .Borders.Item(XlBordersIndex.xlEdgeLeft).LineStyle = XlLineStyle.xlContinuous
                    .Borders.Item(XlBordersIndex.xlEdgeRight).LineStyle = XlLineStyle.xlContinuous
                    .Borders.Item(XlBordersIndex.xlEdgeTop).LineStyle = XlLineStyle.xlContinuous
                    .Borders.Item(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlContinuous
                    .Borders.Item(XlBordersIndex.xlInsideHorizontal).LineStyle = XlLineStyle.xlContinuous
                    .Borders.Item(XlBordersIndex.xlInsideVertical).LineStyle = XlLineStyle.xlContinuous

                End With

                ' Mise en page.
                objWorkSheet.Select()
                ' Columns on the application refers to the active sheet, which is why the sheet is
                ' selected first.
                objAppExcel.Columns.AutoFit()


                ' Enregistrement du ficher Excel. --------------------------------------------
                objWorkBook.SaveAs(_NomFichier)
                ' Progress, status and cursor are restored only after SaveAs returns.
                ProgressBarReset()
                StatusClearInfo()
                CursorSetDefaut()

LiberationObjets:
                ' Libération des objets COM en mémoire. --------------------------------------
                If objWorkSheet IsNot Nothing Then
                    objWorkSheet = Nothing
                End If

                If objWorkBook IsNot Nothing Then
                    ' Closes without saving again; on the normal path the workbook has already
                    ' been saved under the target name.
                    objWorkBook.Close(False)
                    objWorkBook = Nothing
                End If


            End Using

            Return True

        End Function

#End Region

    End Class

End Namespace
