Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Extractions

''' <summary>The yearly levy extraction (CotisationAnnuelleExtractor) on MariaDB: each selection path, one herd and in bulk, and its rules.</summary>
Public Class LevyTests
    Implements IDisposable

    ''' <summary>
    ''' Herd numbers created through NouveauCheptel during one test. Dispose works only from this
    ''' list, so every herd a test inserts has to pass through it.
    ''' </summary>
    Private ReadOnly _Cheptels As New List(Of String)

    ''' <summary>Takes the test's herds out of ede.CHEPTEL, so that later bulk runs in the department don't see them.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' For each herd, only the ede.CHEPTEL and ede.CHEPTEL_PERIODE_PRODUCTION rows named in the
        ' statement are deleted.
        For Each num As String In _Cheptels
            Db.Exec("DELETE FROM ede.CHEPTEL WHERE CpCheptel = 'FR' AND NumCheptel = @p0; DELETE FROM ede.CHEPTEL_PERIODE_PRODUCTION WHERE CpCheptel = 'FR' AND NumCheptel = @p0", num)
        Next
    End Sub

    ''' <summary>A herd of the department unique to the test (order number below 900), producing the species from the given date.</summary>
    Private Function NouveauCheptel(dept As String, categorie As String, espece As String, depuis As Date, Optional typeExploitation As String = "10", Optional numero As String = Nothing) As Cheptel
        ' The default number is the department code, three random digits, then an order number
        ' from 000 to 899, e.g. 67 042 317. Numbers ending in 900 or above are built explicitly
        ' through numero, as RecensementOC_Masse does.
        If numero Is Nothing Then numero = dept & Random.Shared.Next(1000).ToString("000") & Random.Shared.Next(900).ToString("000")
        ' Inserts three rows per herd: its identity, with the department code followed by 000 as
        ' postal code; an open-ended production period for the species from depuis; and the
        ' exploitation type ("10" by default, "20" in RecensementOC_Masse for a herd that is not a
        ' farm).
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, Destinataire1, AdresseVoie, CodePostal, Commune, CategorieCheptelBovin) " &
                "VALUES ('FR', @p0, 'EARL TEST', 'EARL TEST', '1 rue du Pré', @p1, 'VILLAGE', @p2);" &
                "INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', @p0, @p3, @p4, NULL);" &
                "INSERT INTO ede.CHEPTEL_INFO VALUES ('FR', @p0, @p5, 0);", numero, dept & "000", categorie, espece, depuis, typeExploitation)
        _Cheptels.Add(numero)
        ' Reloading through Cheptel.Load gives the test a Cheptel built from the rows just
        ' inserted.
        Return Cheptel.Load(New IdentifiantCheptel("FR", numero))
    End Function

    ''' <summary>
    ''' A levy type of a new organisme with its service (5 % discount on automatic debit) and
    ''' articles "code:fixed quantity:unit price:discountable:optional:active by default".
    ''' </summary>
    Private Shared Function NouveauType(annee As Integer, espece As String, mode As String, articles As String(), Optional colonnes As String = "", Optional valeurs As String = "",
                                        Optional org As String = Nothing, Optional dept As Departement = Departement.BasRhin, Optional code As String = Nothing) As TypeCotisation
        ' Without an organisme, "L" plus four upper-case hex digits keeps each type apart from
        ' others of the same year, species and department. The default code of eight hex digits
        ' does the same.
        If org Is Nothing Then org = "L" & Guid.NewGuid().ToString("N").Substring(0, 4).ToUpperInvariant()
        If code Is Nothing Then code = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The service id starts at 100000. Its row carries the 5 that LivreBovin_UnCheptel expects
        ' as TauxRemise on the discountable article.
        Dim idPrest As Integer = 100000 + Random.Shared.Next(900000000)
        ' INSERT IGNORE lets a fixed organisme such as GDSAL or CRAEL be reused across tests and
        ' runs without a duplicate-key failure.
        Db.Exec("INSERT IGNORE INTO dbo.ORGANISME VALUES (@p0, 'Organisme test', 0); INSERT INTO ede.COT_PRESTATION VALUES (@p1, 'Prestation', 5);", org, idPrest)
        ' colonnes and valeurs are spliced into the SQL as they are. Each must start with ", " and
        ' list the same number of items in the same order, e.g. ", NbBovinsArrondi,
        ' MontantCvoForfaitHT" with ", 1, 30". LAST_INSERT_ID returns the new type's id for its
        ' articles.
        Dim id As Integer = CInt(Db.Exec("INSERT INTO ede.COT_TYPE_COTISATION (CdAnnee, CdEspece, CdModeSelection, CdOrganisme, CdDepartement, CdTypeCotisation, LibTypeCotisation, IdPrestation" & colonnes & ") " &
                                         "VALUES (@p0, @p1, @p2, @p3, @p6, @p4, 'Cotisation test', @p5" & valeurs & "); SELECT LAST_INSERT_ID();", annee, espece, mode, org, code, idPrest, CInt(dept)))
        For i As Integer = 0 To articles.Length - 1
            ' Each spec has six colon-separated fields. For example, "LBRE:0:-0.5:0:0:0" gives
            ' mode LBRE, fixed quantity 0, unit price -0.5, and False for discountable, optional
            ' and active by default.
            Dim a As String() = articles(i).Split(":"c)
            ' NumOrdre follows the array index from 0. Both numbers are parsed with the invariant
            ' culture, so "1.5" and "-0.5" read the same under a French culture. Each flag is True
            ' only when its field is exactly "1".
            Db.Exec("INSERT INTO ede.COT_TYPE_COTISATION_ARTICLE (IdTypeCotisation, NumOrdre, CdModeDecompte, QuantiteFixe, PrixUnitaireHT, Remisable, Facultatif, FacultatifActiveDefaut) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                    id, i, a(0), Decimal.Parse(a(1), Globalization.CultureInfo.InvariantCulture), Decimal.Parse(a(2), Globalization.CultureInfo.InvariantCulture), a(3) = "1", a(4) = "1", a(5) = "1")
        Next
        ' The type is read back by its key of year, species, organisme, department (Bas-Rhin by
        ' default) and code, so it carries the stored IdTypeCotisation.
        Return TypeCotisation.Load(New Annee(annee), espece, org, dept, code)
    End Function

    ''' <summary>The levies saved for the type, each read back with its articles through Cotisation.Load.</summary>
    Private Shared Function Enregistrees(typ As TypeCotisation) As List(Of Cotisation)
        ' GROUP_CONCAT folds the type's levies into one comma-separated list ordered by herd
        ' number, so callers get levies sorted by NumeroTiers. A herd billed twice appears twice,
        ' which is why the duplicate test counts 2.
        Dim nums As Object = Db.Exec("SELECT GROUP_CONCAT(NumeroTiers ORDER BY NumeroTiers) FROM ede.COT_COTISATION WHERE IdTypeCotisation = @p0", typ.IdTypeCotisation)
        ' With no levy for the type, GROUP_CONCAT yields NULL, read as DBNull, and the result is
        ' an empty list.
        If TypeOf nums Is DBNull Then Return New List(Of Cotisation)
        Return CStr(nums).Split(","c).Select(Function(n) Cotisation.Load(New IdentifiantCheptel("FR", n), typ)).ToList()
    End Function

    ''' <summary>
    ''' Single-herd extraction. allowDoublon lets a herd already billed for the type be billed
    ''' again.
    ''' </summary>
    Private Shared Function Extraire(typ As TypeCotisation, chept As Cheptel, Optional allowDoublon As Boolean = False) As CotisationCollection
        ' UserMessage.QuestionAnswer is shared state. Setting it to Yes before each run keeps a No
        ' left by an earlier test from cancelling this extraction.
        UserMessage.QuestionAnswer = UserMessageResponse.Yes
        Return New CotisationAnnuelleExtractor().ExtraireCotisations(typ, chept, allowDoublon)
    End Function

    ''' <summary>
    ''' Bulk extraction over a department with all four boolean options on. The default nbMax of 0
    ''' lets several herds through, while 1 stops after the first levy.
    ''' </summary>
    Private Shared Function ExtraireMasse(typ As TypeCotisation, dept As String, Optional nbMax As Integer = 0) As CotisationCollection
        UserMessage.QuestionAnswer = UserMessageResponse.Yes
        Return New CotisationAnnuelleExtractor().ExtraireCotisations(typ, dept, nbMax, True, True, True, True)
    End Function

    ''' <summary>The complement type that the herd-book path reads, shared by every test.</summary>
    Private Shared Sub ComplementNotifElec()
        ' INSERT IGNORE makes the call repeatable, so each herd-book test can call it first
        ' whatever ran before.
        Db.Exec("INSERT IGNORE INTO dbo.ORGANISME VALUES ('CRAEL', 'Chambre', 0); INSERT IGNORE INTO ref.CHEP_TYPE_COMPLEMENT VALUES ('CRAEL', 'FAIP_VXBOU', 'Notif. élec. actif non actualisé');")
    End Sub

    Private Shared Sub EditionLivreBovin(chept As Cheptel, annee As Integer, nbBovins As Integer)
        ' Adds one herd-book edition row for the year, dated 31 December, with 3 pages and
        ' nbBovins animals. The tests pair the edition of year N-1 with a levy of year N, e.g.
        ' 2007 for 2008.
        Db.Exec("INSERT INTO ede.HISTO_ARSOE_EDIT VALUES ('FR', @p0, 'LB', @p1, @p2, 3, @p3, 0)", chept.NumeroCheptel.Numero, annee, New Date(annee, 12, 31), nbBovins)
    End Sub

    <Fact>
    Public Sub LivreBovin_UnCheptel_EnregistreLaCotisationSesArticlesEtLaRemiseDuPrelevementAuto()
        ComplementNotifElec()
        ' Only LB is discountable. FIAS has a fixed quantity of 1, LBRE a negative price, and REBO
        ' is optional and active by default.
        Dim typ As TypeCotisation = NouveauType(2008, "BO", "LB", {"LB:0:2:1:0:0", "LBHC:0:1:0:0:0", "FIAS:1:15:0:0:0", "LBRE:0:-0.5:0:0:0", "CVOB:0:1:0:0:0", "REBO:0:1:0:1:1"})
        Dim chept As Cheptel = NouveauCheptel("67", "CPL", "B", #1/1/2000#)
        Dim num As String = chept.NumeroCheptel.Numero
        EditionLivreBovin(chept, 2007, 40)
        ' Adds 2007 notification stats, 2007 UBE (30 cows plus 4.5 other cattle), and an automatic
        ' debit open since 2000 with the type's organisme.
        Db.Exec("INSERT INTO ede.STAT_TYPE_NOTIF VALUES ('FR', @p0, 2007, 9, 2, 1); INSERT INTO stats.CALCUL_UBE (CpCheptel, NumCheptel, CdAnnee, UbeVache, UbeAutresBovins) VALUES ('FR', @p0, '07', 30, 4.5);" &
                "INSERT INTO ede.COT_PRELEVEMENT_AUTO VALUES (@p0, @p1, '2000-01-01', NULL)", num, typ.CodeOrganisme)

        Dim res As CotisationCollection = Extraire(typ, chept)

        Assert.Single(res)
        Dim cot As Cotisation = Enregistrees(typ).Single()
        Assert.Equal(num, cot.NumeroTiers.Numero)
        Assert.Equal(2008, cot.Campagne.AnneeNumber)
        Assert.Equal("P", cot.TypeFacture)
        ' The 40 cattle and the 3 pages come from the 2007 edition row.
        Assert.Equal(40D, cot.NombreBovins)
        Assert.Equal("LB", cot.ModeNombreBovins)
        Assert.Equal(CByte(3), cot.NombrePagesLivreBovins)
        ' 30 + 4.5 = 34.5 from stats.CALCUL_UBE, the value CVOB takes below as its quantity.
        Assert.Equal(34.5D, cot.UbeTotalBovins)
        Assert.Equal("EARL TEST", cot.FactureDestinataire1)
        Dim lb As CotisationArticle = cot.ArticlesTous("LB")
        Assert.Equal(40D, lb.NombreElement)
        Assert.True(lb.Selectionne)
        ' The 5 of the service applies here because of the open automatic debit. LBHC, which is
        ' not discountable, stays at 0.
        Assert.Equal(5D, lb.TauxRemise)
        Assert.False(cot.ArticlesTous("LBHC").Selectionne)
        Assert.Equal(0D, cot.ArticlesTous("LBHC").TauxRemise)
        Assert.Equal(1D, cot.ArticlesTous("FIAS").NombreElement)
        Assert.True(cot.ArticlesTous("FIAS").Selectionne)
        Assert.True(cot.ArticlesTous("LBRE").Selectionne)
        Assert.Equal(34.5D, cot.ArticlesTous("CVOB").NombreElement)
        Assert.True(cot.ArticlesTous("CVOB").Selectionne)
        ' REBO is active by default in its spec, yet it comes out unselected.
        Assert.False(cot.ArticlesTous("REBO").Selectionne)
    End Sub

    <Fact>
    Public Sub LivreBovin_Masse_IgnoreLesCheptelsSansEditionOuSansBovins()
        ComplementNotifElec()
        Dim typ As TypeCotisation = NouveauType(2008, "BO", "LB", {"LB:0:2:0:0:0"})
        ' Has no edition row at all, so the run reports it by number.
        Dim sansEdition As Cheptel = NouveauCheptel("68", "CPV", "B", #1/1/2000#)
        ' Has an edition with 0 cattle and must not be billed either.
        Dim vide As Cheptel = NouveauCheptel("68", "CPV", "B", #1/1/2000#)
        EditionLivreBovin(vide, 2007, 0)
        ' Categories HC and CPLV both qualify, alongside the excluded CPV herds above.
        Dim premier As Cheptel = NouveauCheptel("68", "HC", "B", #1/1/2000#)
        Dim second As Cheptel = NouveauCheptel("68", "CPLV", "B", #1/1/2000#)
        EditionLivreBovin(premier, 2007, 12)
        EditionLivreBovin(second, 2007, 13)

        ' Only premier and second are billed, with 12 and 13 as their LB quantities.
        Assert.Equal(2, ExtraireMasse(typ, "68").Count)

        Assert.Equal({premier.NumeroCheptel.Numero, second.NumeroCheptel.Numero}.OrderBy(Function(n) n), Enregistrees(typ).Select(Function(c) c.NumeroTiers.Numero))
        Assert.Equal({12D, 13D}, Enregistrees(typ).Select(Function(c) c.ArticlesTous("LB").NombreElement).OrderBy(Function(n) n))
        ' Only the herd without an edition is checked in the messages. No assertion looks for the
        ' one with 0 cattle.
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains(sansEdition.FormattedNumeroTiers))
    End Sub

    ''' <summary>APCA follow-up of December 2023 for a 2024 levy, ear tags of 2023, notification subscription and CPB calves.</summary>
    <Fact>
    Public Sub SuiviApca_UnCheptel_CompteLesBouclesAbonnementsEtVeaux()
        Dim typ As TypeCotisation = NouveauType(2024, "BO", "SQ", {"SQ:0:1.5:0:0:0", "FIEL:1:12:0:0:0", "BN98:0:1:0:0:0", "N10H:0:2:0:0:0", "BR2C:0:1:0:0:0", "BREB:0:1:0:0:0",
                                                                  "SMVT:0:0.5:0:0:0", "VXCP:0:3:0:0:0", "CVOB:0:1:0:0:0", "FICP:1:20:0:0:0"},
                                                ", NbBovinsArrondi, MontantCvoForfaitHT, AvecFactBouclesN98", ", 1, 30, 1")
        Dim chept As Cheptel = NouveauCheptel("67", "CPL", "B", #1/1/2000#)
        Dim num As String = chept.NumeroCheptel.Numero
        Dim veau As String = "67" & Random.Shared.Next(100000000).ToString("00000000")
        ' Adds tag batches: 5 of kind "4" in March 2023, 2 of kind "8" in April 2023, 3 HDX of
        ' kind "4" in May 2023, and 1 FDX in May 2022, before the year that precedes the levy.
        Db.InsererBoucles(num, "4", "", 5, #3/1/2023#)
        Db.InsererBoucles(num, "8", "", 2, #4/1/2023#)
        Db.InsererBoucles(num, "4", "HDX", 3, #5/1/2023#)
        Db.InsererBoucles(num, "4", "FDX", 1, #5/1/2022#)
        ' Adds a December 2023 follow-up of 35.4 cattle, 7 in the last field of the 2023
        ' notification stats, a subscription open since June 2022, a CPB contract, one calf born
        ' in February 2023 linked to it, and 2023 UBE of 15 + 5.
        Db.Exec("INSERT INTO ede.SUIVI_APCA VALUES ('FR', @p0, '202312', 'TBE003', 35.4);" &
                "INSERT INTO ede.STAT_TYPE_NOTIF VALUES ('FR', @p0, 2023, 0, 0, 7);" &
                "INSERT INTO ede.ABO_NOTIF_ELEC VALUES ('FR', @p0, 'BOV', '2022-06-01', NULL);" &
                "INSERT INTO ede.CONTRAT_CPB VALUES ('FR', @p0, '2020-01-01', NULL);" &
                "INSERT INTO ede.BOVIN (CpBovin, NumBovin, DtNaissance) VALUES ('FR', @p1, '2023-02-02'); INSERT INTO ede.CPB_VEAU VALUES ('FR', @p0, 'FR', @p1);" &
                "INSERT INTO stats.CALCUL_UBE (CpCheptel, NumCheptel, CdAnnee, UbeVache, UbeAutresBovins) VALUES ('FR', @p0, '23', 15, 5);", num, veau)

        Assert.Single(Extraire(typ, chept))

        Dim cot As Cotisation = Enregistrees(typ).Single()
        ' 35.4 becomes 35 because NbBovinsArrondi is 1, and SQ takes the same count.
        Assert.Equal(35D, cot.NombreBovins)
        Assert.Equal(35D, cot.ArticlesTous("SQ").NombreElement)
        Assert.True(cot.ArticlesTous("FIEL").Selectionne)
        ' BN98 matches the five plain kind "4" tags of 2023, N10H the three HDX tags, and BR2C and
        ' BREB the two kind "8" tags. The 2022 FDX tag appears in none of them.
        Assert.Equal(5D, cot.ArticlesTous("BN98").NombreElement)
        Assert.True(cot.AvecFactBouclesN98)
        Assert.Equal(3D, cot.ArticlesTous("N10H").NombreElement)
        Assert.True(cot.ArticlesTous("N10H").Selectionne)
        Assert.Equal(2D, cot.ArticlesTous("BR2C").NombreElement)
        Assert.Equal(2D, cot.ArticlesTous("BREB").NombreElement)
        ' Subscribed before 2023 with no electronic movement: the paper movements are billed.
        Assert.Equal(7D, cot.ArticlesTous("SMVT").NombreElement)
        Assert.True(cot.ArticlesTous("SMVT").Selectionne)
        ' Counts the one CPB calf born in 2023.
        Assert.Equal(1D, cot.ArticlesTous("VXCP").NombreElement)
        Assert.True(cot.ArticlesTous("VXCP").Selectionne)
        Assert.True(cot.ArticlesTous("FICP").Selectionne)
        ' CVO of 20 UBE at 1 € is below the forfait of 30 €: the forfait applies.
        Assert.False(cot.ArticlesTous("CVOB").Selectionne)
        Assert.True(cot.AvecForfaitCvoBovins)
    End Sub

    <Fact>
    Public Sub SuiviApca_Masse_NeGardeQueLesCheptelsDansLesLimitesEtSArreteAuNombreMaximum()
        ' Turns the cattle-count limits on, with a minimum of 10 and a maximum of 50.
        Dim typ As TypeCotisation = NouveauType(2024, "BO", "SQ", {"SQ:0:1.5:0:0:0"}, ", HasLimiteNbBovins, MinNbBovins, MaxNbBovins", ", 1, 10, 50")
        ' The values sit just below, exactly on and just above each bound.
        Dim valeurs As Decimal() = {9.5D, 10D, 50D, 50.5D}
        Dim chepts As New List(Of Cheptel)
        For Each v As Decimal In valeurs
            Dim c As Cheptel = NouveauCheptel("68", "CPL", "B", #1/1/2000#)
            Db.Exec("INSERT INTO ede.SUIVI_APCA VALUES ('FR', @p0, '202312', 'TBE003', @p1)", c.NumeroCheptel.Numero, v)
            chepts.Add(c)
        Next
        ' Has no APCA follow-up row at all.
        Dim sansSuivi As Cheptel = NouveauCheptel("68", "CPL", "B", #1/1/2000#)

        ExtraireMasse(typ, "68")

        Dim nums As List(Of String) = Enregistrees(typ).Select(Function(c) c.NumeroTiers.Numero).OrderBy(Function(n) n).ToList()
        ' 10 and 50 are kept while 9.5 and 50.5 are left out, so both bounds are inclusive.
        Assert.Equal({chepts(1).NumeroCheptel.Numero, chepts(2).NumeroCheptel.Numero}.OrderBy(Function(n) n), nums)
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains(sansSuivi.FormattedNumeroTiers))
        ' With a maximum of one breeder, the bulk run stops after the first levy.
        Assert.Single(ExtraireMasse(NouveauType(2024, "BO", "SQ", {"SQ:0:1.5:0:0:0"}), "68", 1))
    End Sub

    <Fact>
    Public Sub RecensementOC_UnCheptel_FactureLesUbeReproducteursEtDocumentsDeCirculation()
        ' Sets DtRechercheActifOC to 1 January 2024 and the CVO forfait to 8.
        Dim typ As TypeCotisation = NouveauType(2024, "OC", "DTOC", {"FIOC:1:10:0:0:0", "CIOR:0:10:0:0:0", "CICR:0:10:0:0:0", "FIOF:1:8:0:0:0", "OCGD:0:0.2:0:0:0", "DOOC:0:2:0:0:0"},
                                                ", DtRechercheActifOC, MontantCvoForfaitHT", ", '2024-01-01', 8")
        ' Sheep herd with no cattle category, producing since 2010.
        Dim chept As Cheptel = NouveauCheptel("67", "", "O", #1/1/2010#)
        Dim num As String = chept.NumeroCheptel.Numero
        ' Adds censuses for 2022 (1 + 1 + 1) and 2023 (60 + 40 + 0), and documents: two of kind P
        ' in 2023, one P in January 2024 and one of kind E in 2023.
        Db.Exec("INSERT INTO ede.RECENSEMENT_OC (CpCheptel, NumCheptel, CdAnnee, OvinsLaitRepro, OvinsViandeRepro, CaprinsLaitRepro) VALUES ('FR', @p0, 2022, 1, 1, 1), ('FR', @p0, 2023, 60, 40, 0);" &
                "INSERT INTO ede.DOC_CIRC_OC VALUES ('FR', @p0, '2023-03-01', 'P'), ('FR', @p0, '2023-09-01', 'P'), ('FR', @p0, '2024-01-05', 'P'), ('FR', @p0, '2023-10-01', 'E');", num)

        Assert.Single(Extraire(typ, chept))

        Dim cot As Cotisation = Enregistrees(typ).Single()
        ' The 2023 census is used, not the 2022 one.
        Assert.Equal(2023, cot.AnneeRecensementOC.AnneeNumber)
        ' 60 + 40 + 0 = 100, which OCGD also takes as its quantity.
        Assert.Equal(100, cot.TotalReproducteurs)
        ' 100 reproducers give 15 on CIOR, i.e. 0.15 per head.
        Assert.Equal(15D, cot.ArticlesTous("CIOR").NombreElement)
        ' 15 UBE at 10 € is above the 8 € forfait: CVO on the ewes, no forfait.
        Assert.True(cot.ArticlesTous("CIOR").Selectionne)
        Assert.False(cot.ArticlesTous("CICR").Selectionne)
        Assert.False(cot.ArticlesTous("FIOF").Selectionne)
        Assert.True(cot.ArticlesTous("FIOC").Selectionne)
        Assert.Equal(100D, cot.ArticlesTous("OCGD").NombreElement)
        ' Only the two P documents dated 2023 count. The January 2024 one and the E one are left
        ' out.
        Assert.Equal(2D, cot.ArticlesTous("DOOC").NombreElement)
        Assert.True(cot.AvecCvoOvins)
    End Sub

    ''' <summary>The 2021 levies of the GDS of Alsace take the GDS/FMSE quantity of the herd's 2020 levy when it is paid.</summary>
    <Fact>
    Public Sub RecensementOC_Remise2021_RepriseLaQuantiteDeLaCotisation2020Soldee()
        ' The 2020 GDSAL type for Alsace has a fixed key and nothing here deletes it, so it is
        ' created only when absent and reused on later runs.
        If TypeCotisation.Load(New Annee(2020), "OC", "GDSAL", Departement.Alsace, "COOG") Is Nothing Then
            NouveauType(2020, "OC", "DTOC", {"OCFM:0:1:0:0:0"}, org:="GDSAL", dept:=Departement.Alsace, code:="COOG")
        End If
        Dim typ2020 As TypeCotisation = TypeCotisation.Load(New Annee(2020), "OC", "GDSAL", Departement.Alsace, "COOG")
        ' Creates the 2021 type for the same organisme GDSAL, in the default department, with a
        ' negative-price REMI article.
        Dim typ As TypeCotisation = NouveauType(2021, "OC", "DTOC", {"FIOC:1:10:0:0:0", "REMI:0:-5:0:0:0"}, ", DtRechercheActifOC", ", '2021-01-01'", org:="GDSAL")
        Dim solde As Cheptel = NouveauCheptel("67", "", "O", #1/1/2010#)
        Dim impaye As Cheptel = NouveauCheptel("67", "", "O", #1/1/2010#)
        ' Gives each herd a 2020 levy with OCFM quantity 42: solde has nothing left to pay, impaye
        ' still owes 30.
        For Each c In {(solde, 0D), (impaye, 30D)}
            Dim id As Integer = CInt(Db.Exec("INSERT INTO ede.COT_COTISATION (IdTypeCotisation, CdPays, NumeroTiers, CdAnnee, FactureRestePayer, FactureAnnule) VALUES (@p0, 'FR', @p1, 2020, @p2, 0); SELECT LAST_INSERT_ID();",
                                             typ2020.IdTypeCotisation, c.Item1.NumeroCheptel.Numero, c.Item2))
            Db.Exec("INSERT INTO ede.COT_COTISATION_ARTICLE VALUES (@p0, 'OCFM', 42, 1, 0)", id)
        Next

        Extraire(typ, solde)
        Extraire(typ, impaye)

        Dim cots As List(Of Cotisation) = Enregistrees(typ)
        Dim remiSolde As CotisationArticle = cots.Single(Function(c) c.NumeroTiers.Equals(solde.NumeroCheptel)).ArticlesTous("REMI")
        ' The paid herd's REMI takes the 42 of its 2020 OCFM article and is selected.
        Assert.Equal(42D, remiSolde.NombreElement)
        Assert.True(remiSolde.Selectionne)
        Dim remiImpaye As CotisationArticle = cots.Single(Function(c) c.NumeroTiers.Equals(impaye.NumeroCheptel)).ArticlesTous("REMI")
        ' The herd still owing 30 gets no quantity back.
        Assert.Equal(0D, remiImpaye.NombreElement)
    End Sub

    <Fact>
    Public Sub RecensementOC_Masse_IgnoreLesEtablissementsDeServiceEtLesExploitationsNonAgricoles()
        ' Only the first herd below should be billed. Each of the other three breaks one rule.
        Dim typ As TypeCotisation = NouveauType(2024, "OC", "DTOC", {"FIOC:1:10:0:0:0"}, ", DtRechercheActifOC", ", '2024-01-01'")
        ' A goat herd ("C") is taken in by the OC type as well.
        Dim agricole As Cheptel = NouveauCheptel("68", "", "C", #1/1/2010#)
        NouveauCheptel("68", "", "O", #1/1/2010#, typeExploitation:="20")     ' not a farm
        NouveauCheptel("68", "", "O", #1/1/2010#, numero:="68" & Random.Shared.Next(1000).ToString("000") & "9" & Random.Shared.Next(100).ToString("00"))     ' service establishment
        NouveauCheptel("68", "", "O", #1/1/2025#)     ' producing only after the search date

        ExtraireMasse(typ, "68")

        ' Single confirms that the non-farm, the service establishment and the late producer were
        ' all skipped.
        Dim cot As Cotisation = Enregistrees(typ).Single()
        Assert.Equal(agricole.NumeroCheptel.Numero, cot.NumeroTiers.Numero)
        ' Without a census, the new CVO forfait applies.
        Assert.True(cot.AvecNewForfaitCvoOC)
    End Sub

    <Fact>
    Public Sub ListeVolaille_UnCheptel_DetailleParFamilleEtCompteLesCaissesDeCoupDur()
        ' Turns on detail by family and the hard-times fund, and forces the value date to 30 June
        ' 2024.
        Dim typ As TypeCotisation = NouveauType(2024, "VO", "LIAV", {"FIVO:1:25:0:0:0", "CVOV:0:0.01:0:0:0", "CDVO:0:3:0:0:0"},
                                                ", AvecDetailVolaille, AvecCaisseCoupDurVolaille, ForcerDtValeur, DtValeurForcee", ", 1, 1, 1, '2024-06-30'")
        ' A random category prefix keeps the reference rows of different runs apart. Chickens get
        ' 1 in the third column, turkeys 0.
        Dim cat As String = "T" & Random.Shared.Next(1000000).ToString("000000")
        Db.Exec("INSERT INTO ref.CVO_CATEGORIE_VOLAILLE VALUES (@p0, 'Poulets', 1), (@p1, 'Dindes', 0)", cat & "P", cat & "D")
        Dim chept As Cheptel = NouveauCheptel("67", "", "V", #1/1/2010#)
        ' Adds chickens, 1500 in February and 1000 in July 2024, and turkeys, 400 in March 2024
        ' and 999 in December 2023.
        Db.Exec("INSERT INTO ede.CVO_LISTE_VOLAILLE VALUES ('FR', @p0, '2024-02-01', @p1, 1500), ('FR', @p0, '2024-07-01', @p1, 1000), ('FR', @p0, '2024-03-01', @p2, 400), ('FR', @p0, '2023-12-01', @p2, 999)",
                chept.NumeroCheptel.Numero, cat & "P", cat & "D")

        Dim res As CotisationCollection = Extraire(typ, chept)

        Assert.Equal({"Dindes", "Poulets"}, res.Single().DetailVolailles.Select(Function(d) d.Famille).OrderBy(Function(f) f))
        Dim cot As Cotisation = Enregistrees(typ).Single()
        Assert.Equal(New DateOnly(2024, 6, 30), cot.DateValeur)
        ' 1500 + 1000 + 400 = 2900: the July list counts despite the forced date of 30 June, while
        ' the 2023 list does not.
        Assert.Equal(2900D, cot.ArticlesTous("CVOV").NombreElement)
        Assert.True(cot.ArticlesTous("CVOV").Selectionne)
        ' Only the chicken category, flagged 1, matches: 1500 + 1000 = 2500 birds give 2.5, one
        ' unit per thousand.
        Assert.Equal(2.5D, cot.ArticlesTous("CDVO").NombreElement)
        Assert.True(cot.ArticlesTous("CDVO").Selectionne)
        Assert.True(cot.ArticlesTous("FIVO").Selectionne)
    End Sub

    <Fact>
    Public Sub ListeVolaille_Masse_IgnoreUnCheptelDeCategorieInconnue()
        Dim typ As TypeCotisation = NouveauType(2024, "VO", "LIAV", {"FIVO:1:25:0:0:0"})
        Dim cat As String = "T" & Random.Shared.Next(1000000).ToString("000000")
        Db.Exec("INSERT INTO ref.CVO_CATEGORIE_VOLAILLE VALUES (@p0, 'Poulets', 0)", cat)
        Dim connu As Cheptel = NouveauCheptel("68", "", "V", #1/1/2010#)
        Dim inconnu As Cheptel = NouveauCheptel("68", "", "V", #1/1/2010#)
        ' connu's list uses a known category. inconnu's uses cat & "X", which has no row in
        ' ref.CVO_CATEGORIE_VOLAILLE.
        Db.Exec("INSERT INTO ede.CVO_LISTE_VOLAILLE VALUES ('FR', @p0, '2024-02-01', @p2, 100), ('FR', @p1, '2024-02-01', @p3, 100)",
                connu.NumeroCheptel.Numero, inconnu.NumeroCheptel.Numero, cat, cat & "X")

        ExtraireMasse(typ, "68")

        Assert.Equal(connu.NumeroCheptel.Numero, Enregistrees(typ).Single().NumeroTiers.Numero)
        ' The message names the unknown category code.
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains(cat & "X"))
    End Sub

    <Fact>
    Public Sub Verifications_RefusentAvantToutEnregistrement()
        Dim extr As New CotisationAnnuelleExtractor()
        ' Set directly because extr is called here without the helpers.
        UserMessage.QuestionAnswer = UserMessageResponse.Yes
        Dim bovin As TypeCotisation = NouveauType(2024, "BO", "SQ", {"SQ:0:1:0:0:0"})
        Dim chept As Cheptel = NouveauCheptel("67", "CPL", "B", #1/1/2000#)

        ' A missing type or herd is refused, with Nothing as the result.
        Assert.Null(extr.ExtraireCotisations(Nothing, chept, False))
        Assert.Null(extr.ExtraireCotisations(bovin, CType(Nothing, Cheptel), False))
        ' A bulk run with all four options off is refused.
        Assert.Null(extr.ExtraireCotisations(bovin, "67", 0, False, False, False, False))
        ' An empty department is refused.
        Assert.Null(extr.ExtraireCotisations(bovin, "", 0, True, True, True, True))
        ' A herd-book type of 2009 is refused, while the 2008 one in LivreBovin_UnCheptel goes
        ' through.
        Assert.Null(extr.ExtraireCotisations(NouveauType(2009, "BO", "LB", {"LB:0:1:0:0:0"}), chept, False))
        ' A type without articles is refused.
        Assert.Null(extr.ExtraireCotisations(NouveauType(2024, "BO", "SQ", {}), chept, False))
        ' An unknown selection mode "XX" is refused.
        Assert.Null(extr.ExtraireCotisations(NouveauType(2024, "BO", "XX", {"SQ:0:1:0:0:0"}), chept, False))
        ' After every refusal the cursor is back to its default.
        Assert.Equal(CursorType.Defaut, extr.Cursor)
    End Sub

    <Fact>
    Public Sub ReponseNon_ArticleInconnu_EtCheptelDejaFacture()
        Dim chept As Cheptel = NouveauCheptel("67", "CPL", "B", #1/1/2000#)
        ' A follow-up of 20 cattle lets the herd qualify for the SQ path in every step below.
        Db.Exec("INSERT INTO ede.SUIVI_APCA VALUES ('FR', @p0, '202312', 'TBE003', 20)", chept.NumeroCheptel.Numero)

        ' The user answers No: nothing is extracted.
        Dim typ As TypeCotisation = NouveauType(2024, "BO", "SQ", {"SQ:0:1:0:0:0"})
        ' Set after NouveauType and called without the Extraire helper, which would reset the
        ' answer to Yes.
        UserMessage.QuestionAnswer = UserMessageResponse.No
        Assert.Null(New CotisationAnnuelleExtractor().ExtraireCotisations(typ, chept, False))
        Assert.Empty(Enregistrees(typ))

        ' An article code the path does not know aborts the batch: nothing is saved.
        Dim inconnu As TypeCotisation = NouveauType(2024, "BO", "SQ", {"SQ:0:1:0:0:0", "ZZZZ:1:1:0:0:0"})
        ' ZZZZ is not a code of the SQ path.
        Assert.Null(Extraire(inconnu, chept))
        Assert.Empty(Enregistrees(inconnu))

        ' A herd already billed for the type is left out, unless duplicates are allowed.
        Assert.Single(Extraire(typ, chept))
        Assert.Empty(Extraire(typ, chept))
        Assert.Single(Extraire(typ, chept, allowDoublon:=True))
        Assert.Equal(2, Enregistrees(typ).Count)
    End Sub

End Class
