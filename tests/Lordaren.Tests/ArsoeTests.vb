Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection

Public Class ArsoeTests

    ''' <summary>
    ''' Random's instance methods are not thread-safe, so NouveauNumero takes this shared generator
    ''' under SyncLock in case tests call it at the same time.
    ''' </summary>
    Private Shared ReadOnly _Hasard As New Random()

    ''' <summary>A herd number of the Bas-Rhin unique to the test.</summary>
    Private Shared Function NouveauNumero() As String
        SyncLock _Hasard
            ' "67" plus six zero-padded digits always gives eight characters: Next returning 4521
            ' gives "67004521", which the formatting check in
            ' TiersLoader_DesServices_ChargeLeCheptelEnGardantLeTypeDeTiers expects as "FR 67 004
            ' 521".
            Return "67" & _Hasard.Next(0, 1000000).ToString("000000")
        End SyncLock
    End Function

    Private Shared Sub InsererCheptel(numero As String)
        ' The row's address columns are what the assertions read back: AdresseVoie and
        ' DistributionSpeciale joined by a line break, then CodePostal and Commune joined by a
        ' space.
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, DenominationCourte, Destinataire1, AdresseVoie, DistributionSpeciale, CodePostal, Commune, CategorieCheptelBovin, NbBovinsPresents) " &
                "VALUES ('FR', @p0, 'GAEC DU TEST', 'TEST', 'GAEC DU TEST', '1 rue des Prés', 'BP 12', '67000', 'STRASBOURG', 'CPL1', 42)", numero)
    End Sub

    <Fact>
    Public Sub Cheptel_Load_LitLeCheptelSesPeriodesEtSaCopie_RienPourUnInconnu()
        Dim numero As String = NouveauNumero()
        InsererCheptel(numero)
        ' One period per species: "B" with no end date and "O" ended in 2010; the test expects
        ' both periods loaded but only "B" active.
        Db.Exec("INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', @p0, 'B', '2001-01-01', NULL), ('FR', @p0, 'O', '2001-01-01', '2010-12-31')", numero)

        Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel("FR", numero))

        Assert.Equal("GAEC DU TEST", chept.Denomination)
        Assert.Equal("STRASBOURG", chept.CommuneTiers)
        Assert.Equal("CPL1", chept.CategorieCheptelBovin)
        Assert.Equal(42, chept.NombreBovinsPresents)
        Assert.Equal(numero, chept.IdentifiantTiers)
        Dim adr As IAdresse = chept
        Assert.Equal("1 rue des Prés" & Environment.NewLine & "BP 12", adr.AdresseSeuleFormatted)
        Assert.Equal("67000 STRASBOURG", adr.CodePostalCommune)
        Assert.Equal({"B"}, chept.PeriodesProduction.Where(Function(p) p.EstActif).Select(Function(p) p.Espece))
        Assert.Equal(2, chept.PeriodesProduction.Count)

        Dim copie As Cheptel = CType(chept.Copy(), Cheptel)
        Assert.Equal(chept.NumeroCheptel, copie.NumeroCheptel)
        Assert.Equal("67000 STRASBOURG", copie.CodePostalCommune)
        Assert.Equal(42, copie.NombreBovinsPresents)

        ' NouveauNumero always starts with "67" and the rest of the number is digits, so
        ' "67XXXXXX" matches no inserted herd and Load must give Nothing.
        Assert.Null(Cheptel.Load(New IdentifiantCheptel("FR", NouveauNumero().Substring(0, 2) & "XXXXXX")))
    End Sub

    <Fact>
    Public Sub TiersLoader_DesServices_ChargeLeCheptelEnGardantLeTypeDeTiers()
        Dim numero As String = NouveauNumero()
        InsererCheptel(numero)
        ' The loader is resolved from BaseEntity.Services only after Db.UseServices has run.
        Db.UseServices()

        Dim loader As ITiersLoader = BaseEntity.Services.GetRequiredService(Of ITiersLoader)()
        ' The herd is asked for as a Secteur third party; the asserts check that a Cheptel comes
        ' back with Secteur kept as its TypeTiers.
        Dim ti As Tiers = loader.LoadTiers(New IdentifiantTiers(numero, TypeTiersEnum.Secteur))

        Assert.IsAssignableFrom(Of Cheptel)(ti)
        Assert.Equal(TypeTiersEnum.Secteur, ti.NumeroTiers.TypeTiers)
        Assert.Equal("TEST", ti.DenominationCourteTiers)
        Assert.Equal("FR 67 " & numero.Substring(2, 3) & " " & numero.Substring(5), ti.FormattedNumeroTiers)
        Assert.Null(loader.LoadTiers(New IdentifiantTiers("67XXXXXX", TypeTiersEnum.Eleveur)))
    End Sub

    <Fact>
    Public Sub Bovin_Load_LitSexeNaissanceEtTypesRaciaux()
        ' Ten digits: an eight-digit herd-style number followed by "01".
        Dim numero As String = NouveauNumero() & "01"
        ' Per the asserts, sex code '2' reads as Femelle, and the NULL column yields no mother
        ' racial type while '66' yields a father type with race code 66.
        Db.Exec("INSERT INTO ede.BOVIN VALUES ('FR', @p0, '2', '2020-03-15', '66', NULL, '66')", numero)

        Dim bov As Bovin = Bovin.Load(New IdentifiantBovin("FR", numero))

        Assert.Equal(Sexe.Femelle, bov.Sexe)
        Assert.Equal(New DateOnly(2020, 3, 15), bov.DateNaissance)
        Assert.Equal("66", bov.TypeRacialPereIpg.CodeRace)
        Assert.Null(bov.TypeRacialMereIpg)
        Assert.Null(Bovin.Load(New IdentifiantBovin("FR", "XX")))
    End Sub

    <Fact>
    Public Sub IdentifiantCheptel_FormatDepartementEgaliteEtConversion()
        Dim id As New IdentifiantCheptel("FR", "68123456")

        Assert.Equal("FR 68 123 456", id.IdentifiantTiersFormatted)
        Assert.Equal("68123456", id.ToString())
        Assert.Equal(Departement.HautRhin, id.ToDepartement())
        Assert.Equal(id, New IdentifiantCheptel("FR", "68123456"))
        Assert.Single(New HashSet(Of IdentifiantCheptel) From {id, New IdentifiantCheptel("FR", "68123456")})
        Assert.NotEqual(id, New IdentifiantCheptel("BE", "68123456"))
        ' Seven digits instead of eight make the identifier invalid.
        Assert.False(New IdentifiantCheptel("FR", "6812345").IsValid)

        ' Built from a tiers identifier, the cheptel identifier takes "FR" as its country and
        ' keeps the tiers type; the copy constructor on the next lines keeps "BE" from its source.
        Dim depuisTiers As New IdentifiantCheptel(New IdentifiantTiers("67000001", TypeTiersEnum.SurExploitationPrincipale))
        Assert.Equal("FR", depuisTiers.CodePays)
        Assert.Equal(TypeTiersEnum.SurExploitationPrincipale, depuisTiers.TypeTiers)
        Assert.Equal("BE", New IdentifiantCheptel(New IdentifiantCheptel("BE", "12345678")).CodePays)

        ' A ten-digit bovine number is grouped as country, two digits, then two blocks of four.
        Assert.Equal("FR 67 1234 5678", New IdentifiantBovin("FR", "6712345678").IdentifiantBovinFormatted)
    End Sub

End Class
