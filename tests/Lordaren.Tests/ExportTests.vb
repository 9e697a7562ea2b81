Imports System.IO
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports NPOI.SS.UserModel

''' <summary>Excel exports of invoices (written with NPOI through the NetOffice stand-in) and the invoice entities.</summary>
Public Class ExportTests

    ''' <summary>A levy type of the given species for the organisme TSTPR (campaign 2025).</summary>
    Friend Shared Function InsererTypeCotisation(espece As String) As TypeCotisation
        ' INSERT IGNORE keeps TSTPR as a single row, however many times the helper is called.
        Db.Exec("INSERT IGNORE INTO dbo.ORGANISME (CdOrganisme, LibOrganisme) VALUES ('TSTPR', 'GDS des tests')")
        ' Each call adds a new 2025 levy type for department 68, with the species used as both
        ' code and label. The id comes back from LAST_INSERT_ID.
        Dim id As Integer = CInt(Db.Exec("INSERT INTO ede.COT_TYPE_COTISATION (CdAnnee, CdEspece, LibEspece, CdModeSelection, CdOrganisme, CdDepartement, CdTypeCotisation, LibTypeCotisation) " &
                                         "VALUES (2025, @p0, @p0, 'LB', 'TSTPR', 68, 'TEST', 'Cotisation des tests'); SELECT LAST_INSERT_ID();", espece))
        Return TypeCotisation.Load(id)
    End Function

    ''' <summary>A levy of the herd and its invoice; gives the invoice's id.</summary>
    Friend Shared Function InsererFacture(typCot As TypeCotisation, chept As Cheptel, numeroOrdre As Integer, ht As Decimal, statut As String,
                                          Optional annule As Boolean = False, Optional restePayer As Decimal = 0D, Optional typeTiers As Integer = 1) As Integer
        ' A levy row is written first, then an invoice pointing to it. TVA is computed in SQL as
        ' 20% of HT, so 100 becomes 20. typeTiers defaults to 1, and the sector test passes 3.
        Dim idCot As Integer = CInt(Db.Exec("INSERT INTO ede.COT_COTISATION (IdTypeCotisation, CdPays, NumeroTiers, CdAnnee) VALUES (@p0, 'FR', @p1, 2025); SELECT LAST_INSERT_ID();",
                                            typCot.IdTypeCotisation, chept.NumeroCheptel.Numero))
        Return CInt(Db.Exec("INSERT INTO ede.FAC_FACTURE (IdCotisation, CdOrganisme, TypeTiers, NumeroTiers, NumeroOrdre, Destinataire1, AdresseVoie, CodePostal, Commune, " &
                            "MontantHT, MontantTva, RestePayer, CdStatut, LibModePaiement, NumeroTitre, DtTitre, DtValeur, Annule) " &
                            "VALUES (@p0, 'TSTPR', @p7, @p1, @p2, 'EARL DES TESTS', '3 rue du Pré', '01000', 'COLMAR', @p3, @p3 * 0.2, @p4, @p5, 'Chèque', 42, '2025-03-01', '2025-02-15', @p6); SELECT LAST_INSERT_ID();",
                            idCot, chept.NumeroCheptel.Numero, numeroOrdre, ht, restePayer, statut, annule, typeTiers))
    End Function

    ''' <summary>
    ''' The workbook is read into memory inside the Using, so the stream can close while the
    ''' workbook is still used.
    ''' </summary>
    Private Shared Function Ouvrir(fichier As String) As IWorkbook
        Using fs As New FileStream(fichier, FileMode.Open, FileAccess.Read)
            Return WorkbookFactory.Create(fs)
        End Using
    End Function

    ''' <summary>
    ''' Rows and columns are 1-based here and 0-based in NPOI, so Texte(sh, 2, 14) reads row 1, cell
    ''' 13.
    ''' </summary>
    Private Shared Function Texte(sh As ISheet, ligne As Integer, colonne As Integer) As String
        Return sh.GetRow(ligne - 1).GetCell(colonne - 1).ToString()
    End Function

    <Fact>
    Public Sub CotisationListeComptaVersXls_CreateFile_EcritUneLigneParFacture()
        Dim typCot As TypeCotisation = InsererTypeCotisation("BO")
        Dim chept As Cheptel = PrintTests.InsererCheptel("68")
        InsererFacture(typCot, chept, 1, 100D, "P")
        InsererFacture(typCot, chept, 2, 50D, "I")
        ' A GUID in the file name keeps concurrent runs from writing the same file.
        Dim fichier As String = Path.Combine(Path.GetTempPath(), "liste-" & Guid.NewGuid().ToString("N") & ".xls")

        Assert.True(New CotisationListeComptaVersXls(fichier, typCot, FactureCollection.Load(typCot)).CreateFile())

        Dim sh As ISheet = Ouvrir(fichier).GetSheetAt(0)
        Assert.StartsWith("Cotis. 2025 | ", sh.SheetName)
        Assert.Equal("N° Ordre", Texte(sh, 1, 1))
        Assert.Equal("N° Titre", Texte(sh, 1, 14))
        ' LastRowNum is 0-based, so 3 rows means a header plus the two invoices.
        Assert.Equal(3, sh.LastRowNum + 1)
        ' Order number 1 is padded to four digits as "0001".
        Assert.Equal("0001", Texte(sh, 2, 1))
        Assert.Equal(chept.NumeroCheptel.Numero, Texte(sh, 2, 2))
        Assert.Equal("01000", Texte(sh, 2, 8))
        ' The amount is HT plus TVA: 100 + 20 = 120, formatted as currency.
        Assert.Equal(120.0, sh.GetRow(1).GetCell(9).NumericCellValue)
        Assert.Equal("#,##0.00 $", sh.GetRow(1).GetCell(9).CellStyle.GetDataFormatString())
        ' Status "P" shows as "Payée" and "I" as "Impayée", as on the third row.
        Assert.Equal("Payée", Texte(sh, 2, 11))
        Assert.Equal("Chèque", Texte(sh, 2, 12))
        Assert.Equal(New Date(2025, 3, 1), CDate(sh.GetRow(1).GetCell(12).DateCellValue))
        Assert.Equal("dd/mm/yyyy", sh.GetRow(1).GetCell(12).CellStyle.GetDataFormatString())
        ' Title number 42 is padded to seven digits, "0000042".
        Assert.Equal("0000042", Texte(sh, 2, 14))
        Assert.Equal("Impayée", Texte(sh, 3, 11))
        Assert.Equal(BorderStyle.Thin, sh.GetRow(0).GetCell(0).CellStyle.BorderLeft)
        Assert.Equal(BorderStyle.Thin, sh.GetRow(2).GetCell(13).CellStyle.BorderBottom)
        ' Column widths are in 1/256 of a character, so this asks for more than 10 characters.
        Assert.True(sh.GetColumnWidth(2) > 256 * 10)
    End Sub

    Private Shared Function InsererBordereau(ParamArray idFactures As Integer()) As BordereauTransDetteAtm
        ' A 2025 transfer slip is created, and each invoice id is linked to it in
        ' ATM_BORDEREAU_FACTURE.
        Dim id As Integer = CInt(Db.Exec("INSERT INTO ede.ATM_BORDEREAU (CdAnnee) VALUES (2025); SELECT LAST_INSERT_ID();"))
        For Each f As Integer In idFactures
            Db.Exec("INSERT INTO ede.ATM_BORDEREAU_FACTURE VALUES (@p0, @p1)", id, f)
        Next
        Return BordereauTransDetteAtm.Load(id)
    End Function

    <Fact>
    Public Sub ExportXlsImpayeAtmV2_CreateFiles_UnFichierParDepartementSansLesFacturesAnnulees()
        Dim typCot As TypeCotisation = InsererTypeCotisation("BO")
        Dim chept67 As Cheptel = PrintTests.InsererCheptel("67", 3)
        Dim chept68 As Cheptel = PrintTests.InsererCheptel("68", 0)
        ' Only the 67 holder has a title, an address and a phone. The 68 holder has just a name.
        Db.Exec("INSERT INTO ede.DETENTEUR (CpDetenteur, NumDetenteur, Civilite, Nom, Adresse1, CodePostal, Commune, Telephone1) VALUES ('FR', @p0, 'M.', 'DUPONT', '1 rue Haute', '67000', 'STRASBOURG', '0388123456')", chept67.NumeroCheptel.Numero)
        Db.Exec("INSERT INTO ede.DETENTEUR (CpDetenteur, NumDetenteur, Nom) VALUES ('FR', @p0, 'EARL MARTIN')", chept68.NumeroCheptel.Numero)
        ' Only the 67 herd gets an open bovine production period. The 68 herd has none, which
        ' produces the inactive remark checked at the end.
        Db.Exec("INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', @p0, 'B', '2001-01-01', NULL)", chept67.NumeroCheptel.Numero)
        ' Three invoices: an unpaid 67 one with 120 still due, a cancelled 67 one, and a paid 68
        ' one.
        Dim bord As BordereauTransDetteAtm = InsererBordereau(
            InsererFacture(typCot, chept67, 1, 100D, "I", restePayer:=120D),
            InsererFacture(typCot, chept67, 2, 10D, "I", annule:=True),
            InsererFacture(typCot, chept68, 3, 50D, "P"))
        Db.Exec("INSERT INTO ede.ATM_BORDEREAU_ENVOI VALUES (@p0, '2025-06-01')", bord.IdBordereau)
        Dim dossier As New DirectoryInfo(Path.Combine(Path.GetTempPath(), "atm-" & Guid.NewGuid().ToString("N")))

        Assert.True(New ExportXlsImpayeAtmV2(Nothing, dossier, bord).CreateFiles())

        ' One file is written per department, and the names are sorted before comparing.
        Assert.Equal({"Liste CVO ATM Ruminants 2025 - Département 67 - Version 2.xls", "Liste CVO ATM Ruminants 2025 - Département 68 - Version 2.xls"},
                     dossier.GetFiles().Select(Function(f) f.Name).OrderBy(Function(n) n))
        Dim sh As ISheet = Ouvrir(Path.Combine(dossier.FullName, "Liste CVO ATM Ruminants 2025 - Département 67 - Version 2.xls")).GetSheet("Fichier Type")
        Assert.Equal("Département", Texte(sh, 1, 1))
        ' The header plus one row: the cancelled 67 invoice is left out.
        Assert.Equal(2, sh.LastRowNum + 1)
        Assert.Equal("67", Texte(sh, 2, 1))
        Assert.Equal(chept67.NumeroCheptel.Numero, Texte(sh, 2, 2))
        ' Title and name are joined with a space.
        Assert.Equal("M. DUPONT", Texte(sh, 2, 3))
        ' Cell 10 and cell 13 hold 120, the amount still due. Cell 16 holds 0, which equals the
        ' 120 total minus the 120 still due.
        Assert.Equal(120.0, sh.GetRow(1).GetCell(10).NumericCellValue)
        Assert.Equal(120.0, sh.GetRow(1).GetCell(13).NumericCellValue)
        Assert.Equal(0.0, sh.GetRow(1).GetCell(16).NumericCellValue)
        Assert.Equal("", Texte(sh, 2, 18))
        Assert.Equal(New Date(2025, 2, 15), CDate(sh.GetRow(1).GetCell(18).DateCellValue))
        Assert.Equal("dd/mm/yyyy", sh.GetRow(1).GetCell(18).CellStyle.GetDataFormatString())
        Assert.Equal("B", Texte(sh, 2, 20))
        ' The phone digits are regrouped in pairs separated by spaces.
        Assert.Equal("03 88 12 34 56", Texte(sh, 2, 21))

        sh = Ouvrir(Path.Combine(dossier.FullName, "Liste CVO ATM Ruminants 2025 - Département 68 - Version 2.xls")).GetSheet("Fichier Type")
        ' Here cell 16 is 60: the 50 + 10 total minus 0 still due.
        Assert.Equal(60.0, sh.GetRow(1).GetCell(16).NumericCellValue)
        Assert.Equal("Ce cheptel n'est actuellement plus actif pour l'espèce bovine.", Texte(sh, 2, 18))
    End Sub

    <Fact>
    Public Sub ExportXlsImpayeAtmV2_EspeceAutreQueBoOuOc_Refusee()
        ' A "VO" species makes CreateFiles return False, though a file with only its header row is
        ' still written.
        Dim typCot As TypeCotisation = InsererTypeCotisation("VO")
        Dim chept As Cheptel = PrintTests.InsererCheptel("68")
        Db.Exec("INSERT INTO ede.DETENTEUR (CpDetenteur, NumDetenteur, Nom) VALUES ('FR', @p0, 'EARL VOLAILLE')", chept.NumeroCheptel.Numero)
        Dim bord As BordereauTransDetteAtm = InsererBordereau(InsererFacture(typCot, chept, 1, 10D, "I"))
        Dim dossier As New DirectoryInfo(Path.Combine(Path.GetTempPath(), "atm-" & Guid.NewGuid().ToString("N")))

        Assert.False(New ExportXlsImpayeAtmV2(Nothing, dossier, bord).CreateFiles())

        Dim sh As ISheet = Ouvrir(dossier.GetFiles().Single().FullName).GetSheet("Fichier Type")
        Assert.Equal(1, sh.LastRowNum + 1)
    End Sub

    ''' <summary>Entities filled from a table by the framework, through their private New(DataRow, Integer).</summary>
    Private NotInheritable Class Entites(Of T As DataEntity)
        Inherits BaseDataEntityCollection(Of T)

        Public Shared Function Lire(sql As String, id As Integer) As Entites(Of T)
            Dim coll As New Entites(Of T)()
            coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.Text, sql, New Microsoft.Data.SqlClient.SqlParameter("@Id", id)))
            Return coll
        End Function
    End Class

    <Fact>
    Public Sub FactureElevage_DUnSecteur_DonneLeSecteurEtLeControleurDuCheptel()
        Dim typCot As TypeCotisation = InsererTypeCotisation("BO")
        Dim chept As Cheptel = PrintTests.InsererCheptel("68")
        Dim secteur As String = "Z" & Guid.NewGuid().ToString("N").Substring(0, 2).ToUpperInvariant()
        Db.Exec("INSERT IGNORE INTO ede.SECTEUR_CL VALUES (@p0, '99999', 'MEYER', 'Paul')", secteur)
        ' The herd belongs to the new sector from 2020 with no end date.
        Db.Exec("INSERT INTO ede.CHEPTEL_UNITE_LAITIERE VALUES ('FR', @p0, @p1, '2020-01-01', NULL)", chept.NumeroCheptel.Numero, secteur)
        Dim controleur As String = Db.Exec("SELECT NomControleur FROM ede.SECTEUR_CL WHERE NumSecteur = @p0", secteur).ToString()
        ' The typeTiers 3 invoice reports the herd's sector and controller, while the default-type
        ' invoice gives an empty sector.
        Dim idSecteur As Integer = InsererFacture(typCot, chept, 1, 10D, "I", typeTiers:=3)
        Dim idEleveur As Integer = InsererFacture(typCot, chept, 2, 10D, "I")

        Dim fact As FactureElevage = Entites(Of FactureElevage).Lire("SELECT * FROM ede.FAC_FACTURE WHERE IdFacture = @Id", idSecteur).Single()

        Assert.Equal(secteur, fact.CheptelNumeroSecteurCL)
        Assert.Equal(controleur, fact.CheptelNomControleurSecteurCL)
        ' Copy keeps the sector number.
        Assert.Equal(secteur, fact.Copy().CheptelNumeroSecteurCL)
        Assert.Equal("", Entites(Of FactureElevage).Lire("SELECT * FROM ede.FAC_FACTURE WHERE IdFacture = @Id", idEleveur).Single().CheptelNumeroSecteurCL)
    End Sub

    <Fact>
    Public Sub CotisationBovineForVerif_CompareLesNombresDeclareEtCalcule()
        Dim typCot As TypeCotisation = InsererTypeCotisation("BO")
        Dim chept As Cheptel = PrintTests.InsererCheptel("68")
        ' The query adds computed columns to the levy row: 12.4 computed, 12 rounded, declared
        ' count minus 10 as the count on the day, and a rate of 80.
        Dim sql As String = "SELECT c.*, 12.4 AS NbBovinsCalcule, 12 AS NbBovinsCalculeArrondi, c.NombreBovins - 10 AS NbBovinsDtJour, 80 AS TauxNotifElectronique FROM ede.COT_COTISATION c WHERE c.IdCotisation = @Id"
        ' Declared 10 gives a count on the day of 0, flagged as an empty herd. The difference is
        ' 12.4 − 10 = 2.4.
        Dim vide As Integer = CInt(Db.Exec("INSERT INTO ede.COT_COTISATION (IdTypeCotisation, CdPays, NumeroTiers, CdAnnee, NombreBovins) VALUES (@p0, 'FR', @p1, 2025, 10); SELECT LAST_INSERT_ID();", typCot.IdTypeCotisation, chept.NumeroCheptel.Numero))
        ' Declared 12 gives a count on the day of 2, so the herd is not flagged empty, but 12 ≠
        ' 12.4 is still flagged as a different count.
        Dim different As Integer = CInt(Db.Exec("INSERT INTO ede.COT_COTISATION (IdTypeCotisation, CdPays, NumeroTiers, CdAnnee, NombreBovins, FactureAnnule) VALUES (@p0, 'FR', @p1, 2025, 12, 1); SELECT LAST_INSERT_ID();", typCot.IdTypeCotisation, chept.NumeroCheptel.Numero))

        Dim cot As CotisationBovineForVerif = Entites(Of CotisationBovineForVerif).Lire(sql, vide).Single()
        Assert.Equal(12.4D, cot.NombreBovinsCalcule)
        Assert.Equal(2.4D, cot.DifferenceBovins)
        Assert.True(cot.EstAnomalieCheptelVide)
        Assert.True(cot.EstAnomalieNombreDifferent)

        cot = Entites(Of CotisationBovineForVerif).Lire(sql, different).Single().Copy()
        Assert.Equal(2D, cot.NombreBovinsDateJour)
        Assert.Equal(80D, cot.TauxNotifElectronique)
        Assert.False(cot.EstAnomalieCheptelVide)
        Assert.True(cot.EstAnomalieNombreDifferent)
        ' Once the declared count equals the computed 12.4, no anomaly remains.
        cot.NombreBovins = 12.4D
        Assert.True(cot.EstSansAnomalies)
    End Sub

End Class
