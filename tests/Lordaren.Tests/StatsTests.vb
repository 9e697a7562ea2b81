Imports System.IO
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Core.UI
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Octagri.Process
Imports NPOI.XSSF.UserModel

''' <summary>
''' Tests for the statistics objects, run against a live database through Db: each test seeds rows
''' with SQL, then drives a load, an import, a calculation, a save or a delete and checks what comes
''' back. Shared helpers build the inputs, such as random herd numbers, UBE rows, an xlsx workbook
''' for the import, and a herd with categorized bovines for the headcount calculations. The database
''' is shared, so each test works on its own random herds. Queries that span all herds use years or
''' periods that only one test in the class seeds. Several tests reload after a save to prove what
''' reached the database rather than what stayed in memory.
''' </summary>
Public Class StatsTests

    ''' <summary>A herd number of the department unique to the test.</summary>
    Private Shared Function NouveauNumero(dept As String) As String
        ' The two-digit department is followed by a zero-padded draw from 0 to 999999, so "67" and
        ' 4217 give "67004217". The 8-character length is what Substring(8) on bovine numbers and
        ' Substring(2) on the herd number rely on further down. Collisions are only unlikely, not
        ' excluded.
        Return dept & Random.Shared.Next(1000000).ToString("000000")
    End Function

    ''' <summary>
    ''' NbJoursVache is fixed at 365, UbeVache at 1.5 and NbOvinsLait at 12, the values the first
    ''' test asserts. cdAnnee is the two-digit year code, so "24" is read back as year 2024.
    ''' </summary>
    Private Shared Sub InsererCalculUbe(numero As String, cdAnnee As String, cotisationBovine As Decimal)
        Db.Exec("INSERT INTO stats.CALCUL_UBE (CpCheptel, NumCheptel, CdAnnee, CotisationBovine, NbJoursVache, UbeVache, NbOvinsLait) VALUES ('FR', @p0, @p1, @p2, 365, 1.5, 12)",
                numero, cdAnnee, cotisationBovine)
    End Sub

#Region " Calculs d'UBE "

    <Fact>
    Public Sub CalculUbe_Load_LitLeCalculDuCheptelEtSesAnnees()
        Dim numero As String = NouveauNumero("67")
        InsererCalculUbe(numero, "23", 120.5D)
        InsererCalculUbe(numero, "24", 130D)
        Dim id As New IdentifiantCheptel("FR", numero)

        ' Year 2024 selects the "24" row, so the cotisation is 130 and not the 120.5 of "23".
        Dim ube As CalculUbe = CalculUbe.Load(id, New Annee(2024))

        Assert.Equal(130D, ube.CotisationBovine)
        Assert.Equal(365, ube.NombreJoursVache)
        Assert.Equal(1.5D, ube.UbeVache)
        Assert.Equal(12, ube.NombreOvinsLait)
        ' The department comes from the herd number's prefix "67".
        Assert.Equal(Departement.BasRhin, ube.Departement)
        Assert.Equal(130D, ube.Copy().CotisationBovine)
        ' No "25" row exists, so Load returns Nothing rather than an empty object.
        Assert.Null(CalculUbe.Load(id, New Annee(2025)))
        ' Both years of the herd are expected, in ascending order and in four-digit notation.
        Assert.Equal({"2023", "2024"}, CalculUbeCollection.Load(id).Select(Function(u) u.Annee.Notation4Chiffres))
    End Sub

    <Fact>
    Public Sub CalculUbeCollection_LoadAnneeDepartement_NeGardeQueLeDepartementOuTous()
        ' Year 2038 is seeded only by this test in the class, so the department filter is checked
        ' against rows it controls.
        Dim bas As String = NouveauNumero("67")
        Dim haut As String = NouveauNumero("68")
        Dim ardennes As String = NouveauNumero("08")
        For Each numero As String In {bas, haut, ardennes}
            InsererCalculUbe(numero, "38", 1D)
        Next
        ' A second Haut-Rhin herd is seeded for 2037 only, outside the year being loaded.
        InsererCalculUbe(NouveauNumero("68"), "37", 1D)

        Dim duHaut = CalculUbeCollection.Load(New Annee(2038), Departement.HautRhin).Select(Function(u) u.NumeroCheptel.Numero).ToList()
        Dim tous = CalculUbeCollection.Load(New Annee(2038), Departement.NonDefini).Select(Function(u) u.NumeroCheptel.Numero).ToList()

        Assert.Contains(haut, duHaut)
        Assert.DoesNotContain(bas, duHaut)
        ' Every row returned for Haut-Rhin has the "68" prefix, not just the seeded herd.
        Assert.True(duHaut.All(Function(n) n.StartsWith("68")))
        ' Department 8 matches the number "08…" despite its leading zero.
        Assert.Contains(ardennes, CalculUbeCollection.Load(New Annee(2038), CType(8, Departement)).Select(Function(u) u.NumeroCheptel.Numero))
        ' tous must contain at least the three seeded herds, so NonDefini lifts the department
        ' filter.
        Assert.Superset(New HashSet(Of String)({bas, haut, ardennes}), New HashSet(Of String)(tous))
    End Sub

#End Region

#Region " Import des calculs d'UBE "

    ''' <summary>
    ''' These are the header texts of the 19 columns of the UBE sheet, in the order of the values
    ''' each test row gives. They are written verbatim, spaces, € signs and accents included.
    ''' </summary>
    Private Shared ReadOnly _Colonnes As String() = {"Cheptel", "Cotisation_bovine (€)", "Cotisation_ovine (€)", "Cotisation_caprine (€)", "Nb Jr _Vache", "Nb Jr _Mâle", "Nb Jr _Génisse",
        "UBE bovin _vache", "UBE bovin_autre", "REOLAN", "REOVAN", "EFOEAP", "UBE Ovin _reproducteur", "UBE Ovin_engraisseur", "RECAAN", "RECVAN", "EFCEAP",
        "UBE Caprin _reproducteur", "UBE caprin_engraisseur"}

    ''' <summary>An .xlsx with the sheet "UBE": the header row, then one row per array (Nothing = empty cell).</summary>
    Private Shared Function EcrireClasseur(ParamArray lignes As Object()()) As String
        ' A new GUID in "N" format gives each call its own file in the temp folder.
        Dim fichier As String = Path.Combine(Path.GetTempPath(), "ube-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim wb As New XSSFWorkbook()
        Dim sheet = wb.CreateSheet("UBE")
        Dim entete = sheet.CreateRow(0)
        For c As Integer = 0 To _Colonnes.Length - 1
            entete.CreateCell(c).SetCellValue(_Colonnes(c))
        Next
        For r As Integer = 0 To lignes.Length - 1
            ' Data rows start at index 1 because row 0 holds the header.
            Dim row = sheet.CreateRow(r + 1)
            For c As Integer = 0 To lignes(r).Length - 1
                ' Only String and Double values produce a cell. Nothing, or any other type such as
                ' an Integer literal, leaves the cell absent, which is why numbers are given as
                ' 365.0 rather than 365.
                If TypeOf lignes(r)(c) Is String Then row.CreateCell(c).SetCellValue(CStr(lignes(r)(c)))
                If TypeOf lignes(r)(c) Is Double Then row.CreateCell(c).SetCellValue(CDbl(lignes(r)(c)))
            Next
        Next
        ' FileMode.Create overwrites an existing file, and the stream is closed before the path is
        ' returned.
        Using fs As New FileStream(fichier, FileMode.Create)
            wb.Write(fs)
        End Using
        Return fichier
    End Function

    <Fact>
    Public Sub ImportCalculUbeCollection_Load_LitLaFeuilleExcelPuisDeleteCalculUbeEffaceAnneeEtDepartement()
        Dim numero As String = NouveauNumero("29")
        ' One row of 19 values matching _Colonnes, with Nothing under "Cotisation_caprine (€)".
        Dim fichier As String = EcrireClasseur(
            New Object() {"FR" & numero, 150.25, 10.0, Nothing, 365.0, 200.0, 100.0, 1.25, 0.5, 3.0, 4.0, 5.0, 0.6, 0.7, 6.0, 7.0, 8.0, 0.8, 0.9})

        Dim col As ImportCalculUbeCollection = ImportCalculUbeCollection.Load(fichier, "UBE")

        Dim ube As ImportCalculUbe = Assert.Single(col)
        Assert.Equal(New IdentifiantCheptel("FR", numero), ube.NumeroCheptel)
        ' The department, 29, is taken from the herd number after the "FR" prefix.
        Assert.Equal(CType(29, Departement), ube.Departement)
        Assert.Equal(150.25D, ube.CotisationBovine)
        ' The empty caprine cotisation cell is read as 0.
        Assert.Equal(0D, ube.CotisationCaprine)
        Assert.Equal(200, ube.NombreJoursMale)
        Assert.Equal(100, ube.NombreJoursGenisse)
        ' The 8 comes from the EFCEAP column and the 0.9 from the last column, "UBE
        ' caprin_engraisseur".
        Assert.Equal(8, ube.NombreCaprinsEngraissement)
        Assert.Equal(0.9D, ube.UbeCaprinsEngraissement)
        ' An unknown sheet name gives Nothing instead of an exception.
        Assert.Null(ImportCalculUbeCollection.Load(fichier, "Absente"))

        Dim autre As String = NouveauNumero("67")
        ' These three rows show what the delete spares: the same herd in 2046, and a Bas-Rhin herd
        ' in 2047.
        InsererCalculUbe(numero, "47", 1D)
        InsererCalculUbe(autre, "47", 1D)
        InsererCalculUbe(numero, "46", 1D)
        ' The imported row gets its year here, and the save further down stores it under this
        ' year, where the reload finds it.
        ube.Annee = New Annee(2047)
        ' Only the 2047 rows of department 29 are removed. The herd's 2046 row and the department
        ' 67 herd's 2047 row stay, as the next three asserts check.
        Assert.True(ube.DeleteCalculUbe(New Annee(2047), CType(29, Departement)))
        Assert.Null(CalculUbe.Load(New IdentifiantCheptel("FR", numero), New Annee(2047)))
        Assert.NotNull(CalculUbe.Load(New IdentifiantCheptel("FR", numero), New Annee(2046)))
        Assert.NotNull(CalculUbe.Load(New IdentifiantCheptel("FR", autre), New Annee(2047)))

        ' The saved values read back equal the cell values of the sheet.
        Assert.True(col.SaveToDatabase())
        Dim stocke As CalculUbe = CalculUbe.Load(New IdentifiantCheptel("FR", numero), New Annee(2047))
        Assert.Equal(150.25D, stocke.CotisationBovine)
        Assert.Equal(200, stocke.NombreJoursMale)
        Assert.Equal(0.9D, stocke.UbeCaprinsEngraissement)
    End Sub

    <Fact>
    Public Sub ImportCalculUbeCollection_Load_UnNumeroDeCheptelTropCourtArreteLImport()
        ' The first row is valid, but the second carries a herd number of only four digits. The
        ' exception escapes Load, so no collection is returned for the valid row either.
        Dim fichier As String = EcrireClasseur(New Object() {"FR" & NouveauNumero("29")}, New Object() {"FR1234"})

        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() ImportCalculUbeCollection.Load(fichier, "UBE"))
    End Sub

#End Region

#Region " Bilan des boucles électroniques "

    <Fact>
    Public Sub BilanBoucBovinElecCollection_Load_DecompteLesBouclesElectroniquesDuCheptelSurLaPeriode()
        Dim numero As String = NouveauNumero("67")
        ' Counts are seeded by type, technology and date: type "4" HDX 3+2 and FDX 5, type "8" HDX
        ' 7 and FDX 11, plus a blank-technology 13 and a 2040 HDX 17 that must both be ignored.
        Db.InsererBoucles(numero, "4", "HDX", 3, #2/1/2039#)
        Db.InsererBoucles(numero, "4", "HDX", 2, #3/1/2039#)
        Db.InsererBoucles(numero, "4", "FDX", 5, #3/1/2039#)
        Db.InsererBoucles(numero, "8", "HDX", 7, #4/1/2039#)
        Db.InsererBoucles(numero, "8", "FDX", 11, #5/1/2039#)
        Db.InsererBoucles(numero, "4", "", 13, #5/1/2039#)
        Db.InsererBoucles(numero, "4", "HDX", 17, #1/1/2040#)

        ' Load covers every herd in the period, so the seeded herd is picked out by number.
        Dim bilan As BilanBoucBovinElec = BilanBoucBovinElecCollection.Load(New Periode(#1/1/2039#, #12/31/2039#)).Single(Function(b) b.NumeroCheptel.Numero = numero)

        ' The 3 and the 2 of two dates within the period are summed into one figure per type and
        ' technology.
        Assert.Equal(5, bilan.NombreN10Hdx)
        Assert.Equal(5, bilan.NombreN10Fdx)
        Assert.Equal(7, bilan.NombreR2Hdx)
        Assert.Equal(11, bilan.NombreR2Fdx)
        ' The N10 total of 5+5=10 leaves out the 13 with no technology. The R2 total of 7+11=18 is
        ' checked on a copy.
        Assert.Equal(10, bilan.NombreTotalN10)
        Assert.Equal(18, bilan.Copy().NombreTotalR2)
        Assert.Equal(#1/1/2039#, bilan.DateDebutPeriode)
    End Sub

#End Region

#Region " Effectifs par catégorie "

    ''' <summary>
    ''' A herd, a new extraction mode with three categories of milk bovines (cows, heifers, males)
    ''' and its bovines on 30/06/2030: a cow born there, a heifer and a male in boarding ("P"),
    ''' a cow gone before and a male come after the date. Returns the mode.
    ''' </summary>
    Private Shared Function InsererCheptelEtCategories(numero As String) As String
        ' "T" plus the herd number gives each herd a mode code of its own, so categories seeded by
        ' other tests never mix in.
        Dim mode As String = "T" & numero
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination) VALUES ('FR', @p0, 'GAEC EFFECTIF')", numero)
        Db.Exec("INSERT INTO ref.EFF_MODE_EXTRACTION VALUES (@p0, 'Mode de test')", mode)
        ' Ages 0 to 999 exclude none of the bovines seeded below. VL and GEN share sex '2' and
        ' differ by EstVache, while MAL takes sex '1'.
        Db.Exec("INSERT INTO ref.EFF_CATEGORIE (NomCourt, LimiteAgeDebut, LimiteAgeFin, Sexe, Race, EstVache, CdModeExtraction) VALUES " &
                "('VL', 0, 999, '2', 1, 1, @p0), ('GEN', 0, 999, '2', 1, 0, @p0), ('MAL', 0, 999, '1', 1, 0, @p0)", mode)
        ' Each array holds the number suffix, sex, entry cause, entry date, exit date or Nothing,
        ' and a flag that is 1 for the two cows. On 30/06/2030, 01, 02 and 03 are present, while
        ' 04 left on 01/03/2030 and 05 enters on 01/08/2030.
        For Each bov As String() In {New String() {"01", "2", "N", "2025-01-01", Nothing, "1"}, New String() {"02", "2", "P", "2029-01-01", Nothing, "0"},
                                     New String() {"03", "1", "P", "2030-01-01", Nothing, "0"}, New String() {"04", "2", "N", "2025-01-01", "2030-03-01", "1"},
                                     New String() {"05", "1", "A", "2030-08-01", Nothing, "0"}}
            Db.Exec("INSERT INTO ede.BOVIN (CpBovin, NumBovin, Sexe, DtNaissance) VALUES ('FR', @p0, @p1, '2020-01-01')", numero & bov(0), bov(1))
            ' The last value, 2030-07-01, is what the reloaded calculation reports as
            ' DateMajFichierSource.
            Db.Exec("INSERT INTO ede.MVT_BOVIN VALUES ('FR', @p0, 'FR', @p1, @p2, @p3, @p4, 1, @p5, '2030-07-01')", numero, numero & bov(0), bov(3), bov(2), bov(4), CInt(bov(5)))
        Next
        Return mode
    End Function

    Private Shared Function NouvelEffectif(numero As String, mode As String) As Effectif
        Dim eff As New Effectif()
        eff.NumeroCheptel = New IdentifiantCheptel("FR", numero)
        eff.DateEffectif = New DateOnly(2030, 6, 30)
        eff.CodeModeExtraction = mode
        Return eff
    End Function

    <Fact>
    Public Sub Effectif_Calculate_EnregistreUnDetailParBovinDeChaqueCategorieEtLesDecomptes()
        Dim numero As String = NouveauNumero("67")
        Dim mode As String = InsererCheptelEtCategories(numero)
        Dim eff As Effectif = NouvelEffectif(numero, mode)

        ' Calculate also saves, since the Load right after finds the same IdEffectif.
        eff.Calculate()

        Dim relu As Effectif = Effectif.Load(New IdentifiantCheptel("FR", numero), New DateOnly(2030, 6, 30), mode)
        Assert.Equal(eff.IdEffectif, relu.IdEffectif)
        Assert.Equal(New DateOnly(2030, 7, 1), relu.DateMajFichierSource)
        ' Substring(8) strips the 8-character herd number, leaving the seeded suffixes. 04 and 05
        ' are absent because they are not present on the date.
        Assert.Equal({"01", "02", "03"}, relu.Bovins.Select(Function(b) b.NumeroBovin.Numero.Substring(8)).OrderBy(Function(n) n))
        ' There is one bovine per category: 01 as cow, 02 as heifer and 03 as male.
        Assert.Equal({1, 1, 1}, eff.DecompteTout.Select(Function(c) c.NombreBovins))
        Assert.True(eff.HasPension)
        ' The pension count keeps only the two categories holding a "P" entry, 02 and 03.
        Assert.Equal(2, eff.DecomptePensionUniquement.Count)
        Assert.Equal({"02", "03"}, eff.DecomptePensionUniquement.SelectMany(Function(c) c.Bovins).Select(Function(b) b.NumeroBovin.Numero.Substring(8)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Effectif_Calculate_UnTotalIncoherentAnnuleToutEtGardeLeCalculPrecedent()
        Dim numero As String = NouveauNumero("67")
        Dim mode As String = InsererCheptelEtCategories(numero)
        Dim eff As Effectif = NouvelEffectif(numero, mode)
        eff.Calculate()
        ' The extraction date is read from the database so that the later check proves the failed
        ' calculation rewrote nothing.
        Dim extraction As Date = Effectif.Load(eff.IdEffectif).DateExtraction
        ' A beef bovine present at the date falls in no category of the mode.
        Db.Exec("INSERT INTO ede.BOVIN (CpBovin, NumBovin, Sexe, DtNaissance) VALUES ('FR', @p0, '2', '2020-01-01')", numero & "06")
        ' This movement carries 2 in its eighth value where the seeded ones carry 1, and it has
        ' cause 'A', entry in 2028 and no exit, so it counts in the herd total but in no category.
        Db.Exec("INSERT INTO ede.MVT_BOVIN VALUES ('FR', @p0, 'FR', @p1, '2028-01-01', 'A', NULL, 2, 1, '2030-07-01')", numero, numero & "06")

        ' The category sums give 3, but the herd holds 4 bovines at the date. The message quotes
        ' both totals, the stored calculation keeps 3 and its extraction date, and the object in
        ' memory also stays at 3.
        eff.Calculate()

        Assert.Contains(UserMessage.Messages.ToList(), Function(m) m.Contains("Total : 3") AndAlso m.Contains("Total : 4"))
        Dim relu As Effectif = Effectif.Load(eff.IdEffectif)
        Assert.Equal(3, relu.NombreBovins)
        Assert.Equal(extraction, relu.DateExtraction)
        Assert.Equal(3, eff.NombreBovins)
    End Sub

    <Fact>
    Public Sub Effectif_Calculate_UnPremierCalculIncoherentNEnregistreRien()
        Dim numero As String = NouveauNumero("67")
        Dim mode As String = InsererCheptelEtCategories(numero)
        ' Before any calculation, a sixth bovine is present at the date that no category takes.
        Db.Exec("INSERT INTO ede.MVT_BOVIN VALUES ('FR', @p0, 'FR', @p1, '2028-01-01', 'A', NULL, 2, 1, '2030-07-01')", numero, numero & "06")
        Dim eff As Effectif = NouvelEffectif(numero, mode)

        eff.Calculate()

        ' Nothing is stored, and the object keeps DataState NewNotPersistent.
        Assert.Null(Effectif.Load(New IdentifiantCheptel("FR", numero), New DateOnly(2030, 6, 30), mode))
        Assert.Equal(DataState.NewNotPersistent, eff.DataState)
    End Sub

    <Fact>
    Public Sub Effectif_LoadEtDelete_LitLesCalculsDuCheptelEtLeursDetailsPuisLesEfface()
        Dim numero As String = NouveauNumero("67")
        Dim mode As String = InsererCheptelEtCategories(numero)
        ' This calculation is seeded by hand, without Calculate, and Db.Exec returns the id from
        ' LAST_INSERT_ID.
        Dim id As Integer = CInt(Db.Exec("INSERT INTO stats.EFF_PAR_CATEGORIE (NumCheptel, DtEffectif, DtMajFichierSource, DtExtraction, CdModeExtraction) VALUES (@p0, '2030-06-30', '2030-07-01', '2030-07-02 10:00', @p1); SELECT LAST_INSERT_ID()", numero, mode))
        ' For a multi-row insert, MySQL's LAST_INSERT_ID gives the id of the first row, so
        ' idDetail is the 'P' row, as the Load below checks.
        Dim idDetail As Integer = CInt(Db.Exec("INSERT INTO stats.EFF_PAR_CATEGORIE_DETAIL (CdEffectif, CpBovin, NumBovin, CauseEntree, CdCategorie) VALUES (@p0, 'FR', @p1, 'P', 1), (@p0, 'FR', @p2, 'N', 1); SELECT LAST_INSERT_ID()", id, numero & "01", numero & "02"))

        Dim eff As Effectif = Assert.Single(EffectifCollection.Load(New IdentifiantCheptel("FR", numero)))
        Assert.Equal(id, eff.IdEffectif)
        ' The label and the breeder's name are joined in from the mode and herd tables.
        Assert.Equal("Mode de test", eff.ModeExtractionLibelle)
        Assert.Equal("GAEC EFFECTIF", eff.CheptelNomEleveur)
        ' The 2 is the count of the detail rows seeded above.
        Assert.Equal(2, eff.NombreBovins)
        Assert.Equal("P", EffectifDetailBovin.Load(idDetail).CauseEntree)

        ' Delete removes the calculation and its detail rows together.
        Assert.True(eff.Delete())
        Assert.Null(Effectif.Load(id))
        Assert.Null(EffectifDetailBovin.Load(idDetail))

        Dim autre As String = NouveauNumero("67")
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination) VALUES ('FR', @p0, 'AUTRE')", autre)
        ' Only the first herd gets a CFG membership.
        Db.Exec("INSERT INTO ede.CFG_ADHESION (Cheptel, NumCFG, DtAdhesion) VALUES (@p0, '1234567', '2001-02-03')", numero)
        ' Without a herd, IdentifiantTiers is empty.
        Assert.Equal("", New Effectif().IdentifiantTiers)
        Dim nouveau As New Effectif With {.NumeroCheptel = New IdentifiantCheptel("FR", numero)}
        ' The seven-digit CFG number comes back padded to eight digits and grouped 2-3-3, so
        ' "1234567" gives "01 234 567".
        Assert.Equal("01 234 567", nouveau.NumeroCfgFormatted)
        ' After the change of herd, the formatted number follows the new herd, which has no
        ' membership, so the text is empty.
        nouveau.NumeroCheptel = New IdentifiantCheptel("FR", autre)
        Assert.Equal("", nouveau.NumeroCfgFormatted)
    End Sub

#End Region

#Region " Anomalies Octagri "

    ''' <summary>The statuses of db/stats.sql, in case the references were loaded again since.</summary>
    Private Shared Sub InsererStatuts()
        ' INSERT IGNORE skips rows that already exist, so the helper can run before every test
        ' that needs it.
        Db.Exec("INSERT IGNORE INTO ref.EDE_DIVERS (CdRef, ValRef, LibRef) VALUES ('STANCH', '-', 'Aucun'), ('STANCH', 'C', 'A contacter'), ('STANCH', 'D', 'Dossier envoyé'), ('STANCH', 'X', 'Ignoré')")
    End Sub

    <Fact>
    Public Sub CheptelAnoOctagri_CreeeDUnControle_SEnregistreSeRelitEtChangeDeStatut()
        Dim numero As String = NouveauNumero("67")
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, Commune, CategorieCheptelBovin) VALUES ('FR', @p0, 'EARL OCTA', 'COLMAR', 'VL')", numero)
        ' Of the three periods, the 'C' row alone has an end date, in 2002, and the species flags
        ' asserted below follow from that.
        Db.Exec("INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', @p0, 'B', '2001-01-01', NULL), ('FR', @p0, 'C', '2001-01-01', '2002-01-01'), ('FR', @p0, 'V', '2001-01-01', NULL)", numero)
        ' The enterprise code is "E" plus the herd number without its department prefix, and the
        ' external id is EXT-42.
        Db.Exec("INSERT INTO ede.CHEPTEL_ENT_OCTAGRI VALUES ('FR', @p0, @p1, 'EXT-42')", numero, "E" & numero.Substring(2))
        Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel("FR", numero))
        InsererStatuts()

        ' A new anomaly is built from a "different data" check result and is not yet saved.
        Dim ano As New CheptelAnoOctagri(chept, New TiersOctagriCheckResult(TiersOctagriCheckResultType.DonneesDifferentes, "Adresse différente"))
        Assert.True(ano.SaveToDatabase())
        Dim relue As CheptelAnoOctagri = CheptelAnoOctagri.Load(chept, chept.EntrepriseOctagri, 2)

        Assert.Equal("E" & numero.Substring(2), relue.CodeEntrepriseOctagri)
        Assert.Equal("EXT-42", relue.IdEntrepriseOctagri)
        Assert.Equal(TiersOctagriCheckResultType.DonneesDifferentes, relue.CodeAnomalie)
        Assert.Equal("Adresse différente", relue.LibelleAnomalie)
        ' A new anomaly starts at status "-" with no icon.
        Assert.Equal("-", relue.Statut)
        Assert.Equal(BasicIcons.NoIcon, relue.IconeStatut)
        ' EstCaprins is False although a 'C' period exists, because that period ended in 2002.
        Assert.Equal({True, False, False, False, True}, {relue.EstBovins, relue.EstOvins, relue.EstCaprins, relue.EstPorcins, relue.EstVolailles})
        Assert.Equal(LordarenIcons.Volailles, relue.IconeEstVolailles)
        Assert.Equal("EARL OCTA", relue.NomEleveur)
        Assert.Equal("VL", relue.Categorie)
        ' The Octagri link ends with the external id, not the enterprise code.
        Assert.EndsWith("/EXT-42", relue.LienHttpOctagri.ToString())

        ' With True the status change is saved at once, so a fresh Load already sees "C".
        Assert.True(relue.MarkStatutContacter(True))
        Dim contactee As CheptelAnoOctagri = CheptelAnoOctagri.Load(chept.NumeroCheptel, relue.CodeEntrepriseOctagri, 2)
        Assert.Equal("C", contactee.Statut)
        Assert.Equal("A contacter", contactee.LibelleStatut)
        Assert.Equal(LordarenIcons.Telephone, contactee.IconeStatut)
        ' With False the change stays in memory, and the database keeps "C" until SaveToDatabase
        ' writes "X".
        Assert.True(contactee.MarkStatutIgnorer(False))
        Assert.Equal("C", CheptelAnoOctagri.Load(chept.NumeroCheptel, relue.CodeEntrepriseOctagri, 2).Statut)
        Assert.True(contactee.SaveToDatabase())
        Assert.Equal("X", CheptelAnoOctagri.Load(chept.NumeroCheptel, relue.CodeEntrepriseOctagri, 2).Statut)
    End Sub

    <Fact>
    Public Sub CheptelAnoOctagri_Copy_RestitueChaqueChamp_SansEntrepriseLeCodeEstVide()
        Dim numero As String = NouveauNumero("67")
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, Commune) VALUES ('FR', @p0, 'EARL COPIE', 'COLMAR')", numero)
        ' The herd has only an ovine period, and no Octagri enterprise row.
        Db.Exec("INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', @p0, 'O', '2001-01-01', NULL)", numero)
        InsererStatuts()
        Dim ano As New CheptelAnoOctagri(Cheptel.Load(New IdentifiantCheptel("FR", numero)), New TiersOctagriCheckResult(TiersOctagriCheckResultType.EntrepriseAbsente, "Pas d'entreprise"))
        ' "D" is set in memory only, and the copy must carry it.
        Assert.True(ano.MarkStatutDossierEnvoye(False))

        Dim copie As CheptelAnoOctagri = CType(ano.Copy(), CheptelAnoOctagri)

        Assert.Equal(String.Empty, copie.CodeEntrepriseOctagriFormatted)
        ' The 2 is set by the constructor, which received no such value.
        Assert.Equal(2, copie.IndicateurSynchronisation)
        Assert.Equal(TiersOctagriCheckResultType.EntrepriseAbsente, copie.CodeAnomalie)
        Assert.Equal("Pas d'entreprise", copie.LibelleAnomalie)
        Assert.Equal(ano.DateAnomalie, copie.DateAnomalie)
        Assert.Equal("D", copie.Statut)
        Assert.True(copie.EstOvins)
        Assert.False(copie.EstBovins)
        Assert.Equal({"EARL COPIE", "COLMAR"}, {copie.NomEleveur, copie.CommuneEleveur})
    End Sub

#End Region

End Class
