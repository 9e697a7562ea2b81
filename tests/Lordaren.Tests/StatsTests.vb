Imports System.IO
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports NPOI.XSSF.UserModel

Public Class StatsTests

    Private Shared ReadOnly _Hasard As New Random()

    ''' <summary>A herd number of the department unique to the test.</summary>
    Private Shared Function NouveauNumero(dept As String) As String
        SyncLock _Hasard
            Return dept & _Hasard.Next(0, 1000000).ToString("000000")
        End SyncLock
    End Function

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

        Dim ube As CalculUbe = CalculUbe.Load(id, New Annee(2024))

        Assert.Equal(130D, ube.CotisationBovine)
        Assert.Equal(365, ube.NombreJoursVache)
        Assert.Equal(1.5D, ube.UbeVache)
        Assert.Equal(12, ube.NombreOvinsLait)
        Assert.Equal(Departement.BasRhin, ube.Departement)
        Assert.Equal(130D, ube.Copy().CotisationBovine)
        Assert.Null(CalculUbe.Load(id, New Annee(2025)))
        Assert.Equal({"2023", "2024"}, CalculUbeCollection.Load(id).Select(Function(u) u.Annee.Notation4Chiffres))
    End Sub

    <Fact>
    Public Sub CalculUbeCollection_LoadAnneeDepartement_NeGardeQueLeDepartementOuTous()
        Dim bas As String = NouveauNumero("67")
        Dim haut As String = NouveauNumero("68")
        Dim ardennes As String = NouveauNumero("08")
        For Each numero As String In {bas, haut, ardennes}
            InsererCalculUbe(numero, "38", 1D)
        Next
        InsererCalculUbe(NouveauNumero("68"), "37", 1D)

        Dim duHaut = CalculUbeCollection.Load(New Annee(2038), Departement.HautRhin).Select(Function(u) u.NumeroCheptel.Numero).ToList()
        Dim tous = CalculUbeCollection.Load(New Annee(2038), Departement.NonDefini).Select(Function(u) u.NumeroCheptel.Numero).ToList()

        Assert.Contains(haut, duHaut)
        Assert.DoesNotContain(bas, duHaut)
        Assert.True(duHaut.All(Function(n) n.StartsWith("68")))
        Assert.Contains(ardennes, CalculUbeCollection.Load(New Annee(2038), CType(8, Departement)).Select(Function(u) u.NumeroCheptel.Numero))
        Assert.Superset(New HashSet(Of String)({bas, haut, ardennes}), New HashSet(Of String)(tous))
    End Sub

#End Region

#Region " Import des calculs d'UBE "

    Private Shared ReadOnly _Colonnes As String() = {"Cheptel", "Cotisation_bovine (€)", "Cotisation_ovine (€)", "Cotisation_caprine (€)", "Nb Jr _Vache", "Nb Jr _Mâle", "Nb Jr _Génisse",
        "UBE bovin _vache", "UBE bovin_autre", "REOLAN", "REOVAN", "EFOEAP", "UBE Ovin _reproducteur", "UBE Ovin_engraisseur", "RECAAN", "RECVAN", "EFCEAP",
        "UBE Caprin _reproducteur", "UBE caprin_engraisseur"}

    ''' <summary>An .xlsx with the sheet "UBE": the header row, then one row per array (Nothing = empty cell).</summary>
    Private Shared Function EcrireClasseur(ParamArray lignes As Object()()) As String
        Dim fichier As String = Path.Combine(Path.GetTempPath(), "ube-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim wb As New XSSFWorkbook()
        Dim sheet = wb.CreateSheet("UBE")
        Dim entete = sheet.CreateRow(0)
        For c As Integer = 0 To _Colonnes.Length - 1
            entete.CreateCell(c).SetCellValue(_Colonnes(c))
        Next
        For r As Integer = 0 To lignes.Length - 1
            Dim row = sheet.CreateRow(r + 1)
            For c As Integer = 0 To lignes(r).Length - 1
                If TypeOf lignes(r)(c) Is String Then row.CreateCell(c).SetCellValue(CStr(lignes(r)(c)))
                If TypeOf lignes(r)(c) Is Double Then row.CreateCell(c).SetCellValue(CDbl(lignes(r)(c)))
            Next
        Next
        Using fs As New FileStream(fichier, FileMode.Create)
            wb.Write(fs)
        End Using
        Return fichier
    End Function

    <Fact>
    Public Sub ImportCalculUbeCollection_Load_LitLaFeuilleExcelPuisDeleteCalculUbeEffaceAnneeEtDepartement()
        Dim numero As String = NouveauNumero("29")
        Dim fichier As String = EcrireClasseur(
            New Object() {"FR" & numero, 150.25, 10.0, Nothing, 365.0, 200.0, 100.0, 1.25, 0.5, 3.0, 4.0, 5.0, 0.6, 0.7, 6.0, 7.0, 8.0, 0.8, 0.9})

        Dim col As ImportCalculUbeCollection = ImportCalculUbeCollection.Load(fichier, "UBE")

        Dim ube As ImportCalculUbe = Assert.Single(col)
        Assert.Equal(New IdentifiantCheptel("FR", numero), ube.NumeroCheptel)
        Assert.Equal(CType(29, Departement), ube.Departement)
        Assert.Equal(150.25D, ube.CotisationBovine)
        Assert.Equal(0D, ube.CotisationCaprine)
        Assert.Equal(200, ube.NombreJoursMale)
        Assert.Equal(100, ube.NombreJoursGenisse)
        Assert.Equal(8, ube.NombreCaprinsEngraissement)
        Assert.Equal(0.9D, ube.UbeCaprinsEngraissement)
        Assert.Null(ImportCalculUbeCollection.Load(fichier, "Absente"))

        Dim autre As String = NouveauNumero("67")
        InsererCalculUbe(numero, "47", 1D)
        InsererCalculUbe(autre, "47", 1D)
        InsererCalculUbe(numero, "46", 1D)
        Assert.True(ube.DeleteCalculUbe(New Annee(2047), CType(29, Departement)))
        Assert.Null(CalculUbe.Load(New IdentifiantCheptel("FR", numero), New Annee(2047)))
        Assert.NotNull(CalculUbe.Load(New IdentifiantCheptel("FR", numero), New Annee(2046)))
        Assert.NotNull(CalculUbe.Load(New IdentifiantCheptel("FR", autre), New Annee(2047)))
    End Sub

    <Fact>
    Public Sub ImportCalculUbeCollection_Load_UnNumeroDeCheptelTropCourtArreteLImport()
        Dim fichier As String = EcrireClasseur(New Object() {"FR" & NouveauNumero("29")}, New Object() {"FR1234"})

        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() ImportCalculUbeCollection.Load(fichier, "UBE"))
    End Sub

#End Region

#Region " Bilan des boucles électroniques "

    <Fact>
    Public Sub BilanBoucBovinElecCollection_Load_DecompteLesBouclesElectroniquesDuCheptelSurLaPeriode()
        Dim numero As String = NouveauNumero("67")
        Db.Exec("INSERT INTO ede.BOUCLE_BOVIN VALUES ('FR', @p0, '4', 'HDX', 3, '2039-02-01'), ('FR', @p0, '4', 'HDX', 2, '2039-03-01'), ('FR', @p0, '4', 'FDX', 5, '2039-03-01'), " &
                "('FR', @p0, '8', 'HDX', 7, '2039-04-01'), ('FR', @p0, '8', 'FDX', 11, '2039-05-01'), ('FR', @p0, '4', NULL, 13, '2039-05-01'), ('FR', @p0, '4', 'HDX', 17, '2040-01-01')", numero)

        Dim bilan As BilanBoucBovinElec = BilanBoucBovinElecCollection.Load(New Periode(#1/1/2039#, #12/31/2039#)).Single(Function(b) b.NumeroCheptel.Numero = numero)

        Assert.Equal(5, bilan.NombreN10Hdx)
        Assert.Equal(5, bilan.NombreN10Fdx)
        Assert.Equal(7, bilan.NombreR2Hdx)
        Assert.Equal(11, bilan.NombreR2Fdx)
        Assert.Equal(10, bilan.NombreTotalN10)
        Assert.Equal(18, bilan.Copy().NombreTotalR2)
        Assert.Equal(#1/1/2039#, bilan.DateDebutPeriode)
    End Sub

#End Region

End Class
