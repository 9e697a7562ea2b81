' Builds one Excel list of unpaid and paid invoices per department from the invoices of a
' bordereau. CreateFiles first calls MakeListeFactures, which fills the shared _Facts field with
' invoices grouped by department and then by tiers number. It then calls CreateFile once per
' department. Each CreateFile copies the template workbook into the target directory and fills one
' row per non-cancelled invoice on the "Fichier Type" sheet through Excel automation. Any failure
' shows a critical message and stops the remaining departments.
Imports System.IO.Abstractions
Imports Lordaren.Core
Imports Lordaren.Facturation.Objets
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports ExcelApi = NetOffice.ExcelApi
Namespace Facturation.Process.Export

    Public NotInheritable Class ExportXlsImpayeAtmV2
        Inherits LordarenExcelWorkbook

        ''' <summary>
        ''' Template file name, looked up in the ATM subfolder of ModeleDirectory.
        ''' </summary>
        Private Const _NOM_MODELE As String = "ANNEXE 1 - AN1CVO_Envlistimp_v1.xls"

        ''' <summary>
        ''' Target directory for the generated workbooks; CreateFile creates it if it does not exist
        ''' yet.
        ''' </summary>
        Private ReadOnly _CheminFichier As IO.DirectoryInfo
        Private ReadOnly _Bord As BordereauTransDetteAtm

        ''' <summary>
        ''' Department, then tiers number as a string, then that tiers' invoices; the
        ''' SortedDictionary makes rows follow the string order of the tiers numbers within each
        ''' file.
        ''' </summary>
        Private _Facts As Dictionary(Of Departement, SortedDictionary(Of String, FactureCollection))

        Public Sub New(services As IServiceProvider, cheminFichier As IO.DirectoryInfo, bord As BordereauTransDetteAtm)
            MyBase.New(services)
            ArgumentNullException.ThrowIfNull(cheminFichier)
            ArgumentNullException.ThrowIfNull(bord)

            _CheminFichier = cheminFichier
            _Bord = bord
        End Sub

        ''' <summary>
        ''' Reports success only if every department's file was produced; the first failing
        ''' department jumps to echec, and files already written for earlier departments stay on
        ''' disk.
        ''' </summary>
        Public Function CreateFiles() As Boolean
            If MakeListeFactures() Then
                For Each dept As KeyValuePair(Of Departement, SortedDictionary(Of String, FactureCollection)) In _Facts
                    If Not CreateFile(dept.Key, dept.Value) Then GoTo echec
                Next
                Call UserMessage.MessageInformation("Création des fichiers ATM d'impayé", "Les fichiers d'impayé ATM ont été généré avec succès.")
                Return True
            End If
' Reached when grouping returns False or when a department's file fails; the success path returns
' before this label.
echec:
            Call UserMessage.MessageCritical("Création des fichiers ATM d'impayé", "Le processus de création des fichiers d'export ATM a échoué suite à une erreur.")
            Return False
        End Function

        ''' <summary>
        ''' Rebuilds _Facts from scratch on each call, so repeated runs do not accumulate invoices.
        ''' Cancelled invoices are kept here and skipped later in CreateFile. Example: two invoices
        ''' of tiers A and one of tiers B, all mapping to the same department, give one department
        ''' entry with keys A (two invoices) and B (one invoice).
        ''' </summary>
        Private Function MakeListeFactures() As Boolean
            _Facts = New Dictionary(Of Departement, SortedDictionary(Of String, FactureCollection))

            For Each fact As Facture In _Bord.Factures
                Dim dept As Departement = fact.NumeroTiers.ToDepartement
                If Not _Facts.ContainsKey(dept) Then
                    _Facts.Add(dept, New SortedDictionary(Of String, FactureCollection))
                End If
                ' The key is the string form of NumeroTiers, so two tiers that print the same are
                ' merged into one collection.
                If Not _Facts(dept).ContainsKey(fact.NumeroTiers.ToString) Then
                    _Facts(dept).Add(fact.NumeroTiers.ToString, FactureCollection.NewInstance)
                End If
                _Facts(dept)(fact.NumeroTiers.ToString).Add(fact)
            Next
            Return True
        End Function


        ''' <summary>
        ''' Writes one workbook for a single department and returns False on any failure, after the
        ''' user has already been shown a message.
        ''' </summary>
        Private Function CreateFile(dept As Departement, chepts As SortedDictionary(Of String, FactureCollection)) As Boolean

            If Not _CheminFichier.Exists Then
                Call _CheminFichier.Create()
            End If

            Dim fs As IFileSystem = New FileSystem
            Dim newModele As New IO.FileInfo(fs.Path.Combine(ModeleDirectory.FullName, "ATM", _NOM_MODELE))
            If Not newModele.Exists Then
                Call GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement du modèle", "Le fichier Excel de modèle n'a pu être chargé correctement.")
                Return False
            End If

            ' Version number is the count of Envois plus one, and is the same for every department
            ' in a run. For example, two previous envois give "Version 3". CopyTo overwrites any
            ' existing file with that name.
            Dim copyNewModelNum As Integer = _Bord.Envois.Count + 1
            Dim copyNewModel As IO.FileInfo = newModele.CopyTo(
                _CheminFichier.ToString & IO.Path.DirectorySeparatorChar & "Liste CVO ATM Ruminants {0} - Département {1} - Version {2}.xls".ToFormatInvariant(
                _Bord.Campagne.Notation4Chiffres,
                CInt(dept).ToNumberString,
                copyNewModelNum.ToNumberString), True)
            If Not copyNewModel.Exists Then
                Call GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement de la copie du modèle", "Le fichier Excel copié à partir du modèle n'a pu être chargé correctement.")
                Return False
            End If

            Dim retour As Boolean = True

            ' Excel stays hidden with alerts off so that opening, saving and closing never wait on
            ' a dialog.
            Using xlsApp As New ExcelApi.Application
                Dim xlsWkb As ExcelApi.Workbook = Nothing
                Dim xlsWks As ExcelApi.Worksheet = Nothing

                With xlsApp
                    .Visible = False
                    .DisplayAlerts = False

                    Try
                        ' A COM failure while opening jumps to cleanup with nothing written.
                        xlsWkb = .Workbooks.Open(copyNewModel.FullName)
                    Catch ex As System.Runtime.InteropServices.COMException
                        Call GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !", "Excel n'a pas pu ouvrir le classeur <{0}>.", copyNewModel.FullName)
                        retour = False
                        GoTo exitThisEvent
                    End Try

                    Try
                        ' The template must contain a sheet named exactly "Fichier Type".
                        xlsWks = CType(xlsWkb.Worksheets("Fichier Type"), ExcelApi.Worksheet)
                    Catch ex As Runtime.InteropServices.COMException
                        Call GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !", "La feuille de calcul 'Fichier Type' ne peut être chargée.")
                        retour = False
                        GoTo exitThisEvent
                    End Try

                    ' Row 1 holds the template's headers; the row is incremented before each
                    ' write, so data starts at row 2 and currentRow ends on the last written row,
                    ' or stays 1 if nothing was written.
                    Dim currentRow As Integer = 1

                    For Each cheptf As FactureCollection In chepts.Values
                        For Each fact As Facture In cheptf

                            ' A cancelled invoice is skipped without using up a row.
                            If fact.Annule Then Continue For

                            currentRow += 1

                            Dim totalPaye As New Montant
                            Dim totalSolde As New Montant

                            ' The whole invoice total goes to either the unpaid or the paid
                            ' columns, never split. For example, a total of 100 with 30 still due
                            ' shows 100 in columns 12–14 and 0 in columns 15–17.
                            If fact.RestePayer > 0 Then
                                totalSolde.Add(fact.Total)
                            Else
                                totalPaye.Add(fact.Total)
                            End If

                            ' The cast requires the invoice's tiers to be a Cheptel and throws if
                            ' it is not. The holder's details come from a separate load keyed by
                            ' the holder number.
                            Dim ch As Elevage.Objets.Arsoe.Cheptel = CType(fact.Tiers, Elevage.Objets.Arsoe.Cheptel)
                            Dim dt As Elevage.Objets.Arsoe.Detenteur = Elevage.Objets.Arsoe.Detenteur.Load("FR",
                                fact.NumeroTiers.NumeroDetenteur)

                            Dim espece As String = String.Empty
                            ' Maps BO to B and OC to Z. Any other species aborts the whole file:
                            ' Save is skipped, and Close(False) discards the rows already written.
                            Select Case fact.ComplementCotisation.TypeCotisation.Espece.ValRef
                                Case "BO"
                                    espece = "B"
                                Case "OC"
                                    espece = "Z"
                                Case Else
                                    Call UserMessage.MessageCritical("Espèce non prévue dans le traitement",
                                                                     "L'espèce '{0}' n'est pas prévue dans ce traitement.",
                                                                     fact.ComplementCotisation.TypeCotisation.Espece.ValRef)
                                    retour = False
                                    GoTo exitThisEvent
                            End Select

                            ' The leading apostrophe makes Excel store text, which keeps leading
                            ' zeros. Only the first two characters of the cheptel number go in
                            ' this column.
                            xlsWks.Cells(currentRow, 1).Value2 = "'" & ch.NumeroCheptel.ToString.Substring(0, 2)
                            xlsWks.Cells(currentRow, 2).Value2 = "'" & ch.NumeroCheptel.Numero
                            xlsWks.Cells(currentRow, 3).Value2 = (dt.Civilite & " " & dt.Nom).Trim
                            xlsWks.Cells(currentRow, 4).Value2 = dt.Nom
                            xlsWks.Cells(currentRow, 5).Value2 = dt.Adresse1
                            xlsWks.Cells(currentRow, 6).Value2 = dt.Adresse2
                            xlsWks.Cells(currentRow, 7).Value2 = "'" & dt.CodePostal
                            xlsWks.Cells(currentRow, 8).Value2 = dt.Commune

                            xlsWks.Cells(currentRow, 9).Value2 = fact.Total.HT
                            ' Columns 9–17 all use the same currency number format.
                            xlsWks.Cells(currentRow, 9).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 10).Value2 = fact.Total.Tva
                            xlsWks.Cells(currentRow, 10).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 11).Value2 = fact.Total.Ttc
                            xlsWks.Cells(currentRow, 11).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 12).Value2 = totalSolde.HT
                            xlsWks.Cells(currentRow, 12).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 13).Value2 = totalSolde.Tva
                            xlsWks.Cells(currentRow, 13).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 14).Value2 = totalSolde.Ttc
                            xlsWks.Cells(currentRow, 14).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 15).Value2 = totalPaye.HT
                            xlsWks.Cells(currentRow, 15).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 16).Value2 = totalPaye.Tva
                            xlsWks.Cells(currentRow, 16).NumberFormat = "# ##0.00 $"
                            xlsWks.Cells(currentRow, 17).Value2 = totalPaye.Ttc
                            xlsWks.Cells(currentRow, 17).NumberFormat = "# ##0.00 $"


                            Dim messageInactivite As String = String.Empty
                            ' Collects the species that have a production period with no end date,
                            ' meaning still open.
                            Dim speciesActive As New HashSet(Of String)
                            For Each pdp As Elevage.Objets.Arsoe.PeriodeProduction In ch.PeriodesProduction
                                If pdp.DateFinProduction = Nothing Then
                                    If Not speciesActive.Contains(pdp.Espece) Then
                                        Call speciesActive.Add(pdp.Espece)
                                    End If
                                End If
                            Next
                            ' Bovine is flagged inactive if it has no open "B" period or no cattle
                            ' present. Small ruminants are flagged inactive only if neither "O"
                            ' nor "C" is open. If neither test applies, the cell stays empty.
                            If espece = "B" And (Not speciesActive.Contains("B") Or ch.NombreBovinsPresents = 0) Then
                                messageInactivite = "Ce cheptel n'est actuellement plus actif pour l'espèce bovine."
                            End If
                            If espece = "Z" And (Not speciesActive.Contains("O") And Not speciesActive.Contains("C")) Then
                                messageInactivite = "Ce cheptel n'est actuellement plus actif au niveau des petits ruminants."
                            End If

                            xlsWks.Cells(currentRow, 18).Value2 = messageInactivite
                            ' The date is written as a value and shown as day/month/year.
                            xlsWks.Cells(currentRow, 19).Value2 = fact.DateValeur
                            xlsWks.Cells(currentRow, 19).NumberFormat = "dd/mm/yyyy"
                            xlsWks.Cells(currentRow, 20).Value2 = espece

                            Dim phones As String = String.Empty
                            ' Both numbers are joined with a comma, a single number is used alone,
                            ' and the cell stays empty if there is none.
                            If Not String.IsNullOrEmpty(dt.Telephone1) _
                                And Not String.IsNullOrEmpty(dt.Telephone2) Then

                                phones = dt.Telephone1Formatted & ", " & dt.Telephone2Formatted
                            End If
                            If Not String.IsNullOrEmpty(dt.Telephone1) _
                                And String.IsNullOrEmpty(dt.Telephone2) Then
                                phones = dt.Telephone1Formatted
                            End If
                            If String.IsNullOrEmpty(dt.Telephone1) _
                                And Not String.IsNullOrEmpty(dt.Telephone2) Then
                                phones = dt.Telephone2Formatted
                            End If

                            xlsWks.Cells(currentRow, 21).Value2 = phones

                        Next
                    Next

                    ' Borders cover the header row through the last data row across columns 1–21.
                    ' With no data rows, only row 1 gets borders.
                    Dim plage As ExcelApi.Range = xlsWks.Range(xlsWks.Cells(1, 1), xlsWks.Cells(currentRow, 21))
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlEdgeLeft).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlEdgeRight).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlEdgeTop).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlEdgeBottom).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlInsideHorizontal).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous
                    plage.Borders(ExcelApi.Enums.XlBordersIndex.xlInsideVertical).LineStyle = ExcelApi.Enums.XlLineStyle.xlContinuous

                    ' Selecting the sheet makes it active, because .Columns inside With xlsApp
                    ' resolves to the application's active sheet.
                    xlsWks.Select()
                    .Columns.AutoFit()

                    ' Saving happens only on the normal path; every GoTo skips it.
                    xlsWkb.Save()

' Shared cleanup for success and failure. The workbook is closed without saving further changes,
' and Using then disposes the Excel application.
exitThisEvent:
                    If xlsWks IsNot Nothing Then xlsWks = Nothing

                    If xlsWkb IsNot Nothing Then
                        xlsWkb.Close(False)
                        xlsWkb = Nothing
                    End If
                End With
            End Using
            ' False if opening, sheet lookup or species mapping failed, otherwise True.
            Return retour
        End Function

    End Class

End Namespace
