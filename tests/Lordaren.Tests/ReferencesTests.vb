Imports GallaTor.UI.Core
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.References

''' <summary>
''' Herd-count categories, herd lots, rendering establishments with their municipalities and
''' documents, on the MariaDB that db/references.sql loads.
''' </summary>
Public Class ReferencesTests

    ''' <summary>
    ''' Shared by Cle and by the random lot Id in the lot test.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    ''' <summary>A key unique to the test: the prefix followed by random letters and digits.</summary>
    Private Shared Function Cle(prefixe As String, longueur As Integer) As String
        ' Fills up to longueur characters from the ten digits and 26 capital letters, so Cle("Z",
        ' 5) gives "Z" plus four random characters. longueur must be at least the prefix length.
        Return prefixe & New String(Enumerable.Range(0, longueur - prefixe.Length).Select(Function(i) "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"(Rnd.Next(36))).ToArray())
    End Function

    ''' <summary>An establishment saved through its own class (which also refreshes the shared cache).</summary>
    Private Shared Function NouvelEtablissement(debut As Date, fin As Date) As EquarissageEtablissement
        ' The code is random, while the herd number and name are fixed. The save must succeed
        ' before the establishment is returned.
        Dim etab As New EquarissageEtablissement(Cle("T", 10))
        etab.NumeroCheptel = New IdentifiantCheptel("FR", "35238001")
        etab.DateDebutActivite = debut
        etab.DateFinActivite = fin
        etab.NomEtablissement = "Equarrisseur test"
        Assert.True(etab.SaveToDatabase())
        Return etab
    End Function

    ''' <summary>
    ''' fin is typed as Object so that a caller can pass Nothing for an open end instead of a
    ''' default date. These rows are written directly, without going through the classes' checks.
    ''' </summary>
    Private Shared Sub InsererCommune(insee As String, etab As String, debut As Date, fin As Object)
        Db.Exec("INSERT INTO ref.EQUA_COMMUNE (CodeInsee, CdEtabEquarissage, DtDebut, DtFin) VALUES (@p0, @p1, @p2, @p3)", insee, etab, debut, fin)
    End Sub

    ''' <summary>
    ''' Works the same way for documents: the path is fixed and fin may be Nothing.
    ''' </summary>
    Private Shared Sub InsererDocument(etab As String, nom As String, debut As Date, fin As Object)
        Db.Exec("INSERT INTO ref.EQUA_DOCUMENT (CdEtabEquarissage, NomDocument, CheminDocument, DtDebValidite, DtFinValidite) VALUES (@p0, @p1, '/docs', @p2, @p3)", etab, nom, debut, fin)
    End Sub

#Region " Catégories d'effectif "

    Private Shared Function NouveauMode() As String
        ' Creates a fresh extraction mode for each call, labelled "Mode test", so each test's
        ' categories can be loaded by their own mode.
        Dim code As String = Cle("M", 10)
        Db.Exec("INSERT INTO ref.EFF_MODE_EXTRACTION (CdModeExtraction, LibModeExtraction) VALUES (@p0, 'Mode test')", code)
        Return code
    End Function

    Private Shared Function NouvelleCategorie(nom As String, mode As String) As CategorieEffectif
        ' The category is left unsaved with a name, ages 0 to 24, female sex and a mode, so
        ' callers can save or change it.
        Dim cat As New CategorieEffectif()
        cat.NomCourt = nom
        cat.LimiteAgeDebut = 0
        cat.LimiteAgeFin = 24
        cat.Sexe = Sexe.Femelle
        cat.CodeModeExtraction = mode
        Return cat
    End Function

    <Fact>
    Public Sub Categorie_CreeeModifieeEtRetrouveeParLeCache()
        Dim nom As String = Cle("C", 12)
        Dim cat As CategorieEffectif = NouvelleCategorie(nom, NouveauMode())
        ' A successful save gives the new category a positive Id.
        Assert.True(cat.SaveToDatabase())
        Assert.True(cat.IdCategorie > 0)

        Dim lue As CategorieEffectif = CategorieEffectif.GetCategorieEffectif(cat.IdCategorie)
        Assert.Equal(nom, lue.NomCourt)
        Assert.Equal(Sexe.Femelle, lue.Sexe)
        ' NouvelleCategorie never sets TypeProduction or TypeBovin, so these assertions check what
        ' the category holds when read back without them.
        Assert.Equal(TypeProduction.Export, lue.TypeProduction)
        Assert.Equal(TypeAnimal.Vache, lue.TypeBovin)
        ' A second lookup returns the very same instance, which shows the category comes from a
        ' cache.
        Assert.Same(lue, CategorieEffectif.GetCategorieEffectif(cat.IdCategorie))

        cat.LimiteAgeFin = 36
        Assert.True(cat.SaveToDatabase())
        ' The cached category shows the new limit after the save. A single row for the name shows
        ' that the save updated rather than inserted.
        Assert.Equal(36, CategorieEffectif.GetCategorieEffectif(cat.IdCategorie).LimiteAgeFin)
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EFF_CATEGORIE WHERE NomCourt = @p0", nom)))
        ' The Id -1 matches no category.
        Assert.False(CategorieEffectif.CategorieEffectifExists(-1))
    End Sub

    <Fact>
    Public Sub Categorie_SaisieIncompleteOuAgesInverses_Refusee()
        ' A category with an empty name is refused first.
        Dim cat As CategorieEffectif = NouvelleCategorie("", NouveauMode())
        Assert.False(cat.SaveToDatabase())
        cat.NomCourt = Cle("C", 12)
        ' With the lower limit equal to the upper one (24 and 24), the save is refused with the
        ' lower-limit message.
        cat.LimiteAgeDebut = 24
        Assert.False(cat.SaveToDatabase())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("La limite d'âge inférieure"))
        cat.LimiteAgeDebut = 6
        ' Valid ages with no extraction mode are refused too. The final count shows that none of
        ' the three attempts wrote a row.
        cat.ModeExtraction = Nothing
        Assert.False(cat.SaveToDatabase())
        Assert.Equal(0, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EFF_CATEGORIE WHERE NomCourt = @p0", cat.NomCourt)))
    End Sub

    <Fact>
    Public Sub CategorieCollection_ToutesEtCellesDUnModeTriees()
        Dim mode As String = NouveauMode()
        Dim nom As String = Cle("L", 10)
        Dim ins As String = "INSERT INTO ref.EFF_CATEGORIE (NomCourt, LimiteAgeDebut, LimiteAgeFin, Sexe, Race, EstVache, CdModeExtraction) VALUES (@p0, @p1, 99, @p2, 1, 1, @p3)"
        ' The rows are inserted in the order 3, 1, 2, so loading by mode must return them as 1, 2,
        ' 3. The "X" category belongs to another mode.
        Db.Exec(ins, nom & "3", 12, "2", mode)
        Db.Exec(ins, nom & "1", 0, "1", mode)
        Db.Exec(ins, nom & "2", 0, "2", mode)
        Db.Exec(ins, nom & "X", 0, "1", NouveauMode())

        ' The unfiltered load returns all four, whatever their mode.
        Assert.Equal(4, CategorieEffectifCollection.Load().Where(Function(c) c.NomCourt.StartsWith(nom)).Count())
        Dim duMode = CategorieEffectifCollection.Load(ModeExtractionEffectif.Load(mode))
        Assert.Equal({nom & "1", nom & "2", nom & "3"}, duMode.Select(Function(c) c.NomCourt))
        ' The label comes from the mode table that NouveauMode filled.
        Assert.Equal("Mode test", duMode(0).ModeExtractionLibelle)
    End Sub

    <Fact>
    Public Sub EffectifLot_LotsDeReferenceEtLotsComposes()
        Dim mode As String = NouveauMode()
        Dim cat As CategorieEffectif = NouvelleCategorie(Cle("C", 12), mode)
        Dim veaux As CategorieEffectif = NouvelleCategorie(Cle("C", 12), mode)
        Assert.True(cat.SaveToDatabase() AndAlso veaux.SaveToDatabase())
        Dim idLot As Integer = Rnd.Next(100000, Integer.MaxValue)
        ' Two rows with the same IdLot form one lot of 7 and 5 animals.
        Db.Exec("INSERT INTO ref.EFF_LOT (IdLot, IDCategorie, Effectif) VALUES (@p0, @p1, 7), (@p0, @p2, 5)", idLot, cat.IdCategorie, veaux.IdCategorie)

        Dim lot As EffectifLot = EffectifLotService.LoadRef().Single(Function(l) l.IdLot = idLot)
        ' The lot's Effectif is the sum of its compositions: 7 + 5 = 12.
        Assert.Equal(12, lot.Effectif)
        Assert.Equal(veaux.NomCourt, lot.Single(Function(c) c.Effectif = 5).Categorie.NomCourt)

        ' A new lot built from two compositions of the same category, 4 and 6, totals 10. With no
        ' composition the lot is empty.
        Assert.Equal(10, EffectifLotService.[New](New CompositionEffectifLot(cat, 4), New CompositionEffectifLot(cat, 6)).Effectif)
        Assert.Empty(EffectifLotService.[New]())
    End Sub

#End Region

#Region " Etablissements d'équarissage "

    <Fact>
    Public Sub Etablissement_CreeAvecDocumentsEtCommunesPuisModifie()
        ' Nothing is written until the single SaveToDatabase below, which stores the establishment
        ' together with its document and commune.
        Dim etab As New EquarissageEtablissement(Cle("T", 10))
        etab.NumeroCheptel = New IdentifiantCheptel("FR", "35238001")
        etab.DateDebutActivite = #1/1/2020#
        etab.NomEtablissement = "Equarrisseur"
        Dim doc As New EquarissageDocument(etab)
        doc.NomDocument = "convention.pdf"
        doc.CheminDocument = "/docs/convention.pdf"
        doc.DateDebutValidite = #1/1/2021#
        etab.Documents.Add(doc)
        Dim com As New EquarissageCommune()
        com.CodeInsee = Cle("Z", 5)
        com.DateDebut = #1/1/2021#
        etab.Communes.Add(com)

        ' No end date is set on any of the three, so each row is checked for a NULL end and for
        ' the establishment's code.
        Assert.True(etab.SaveToDatabase())
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0 AND DtFinActivite IS NULL", etab.IdEtablissementEquarissage)))
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_DOCUMENT WHERE IdDocument = @p0 AND CdEtabEquarissage = @p1 AND DtFinValidite IS NULL", doc.IdDocument, etab.IdEtablissementEquarissage)))
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_COMMUNE WHERE IdCommune = @p0 AND CdEtabEquarissage = @p1 AND DtFin IS NULL", com.IdCommune, etab.IdEtablissementEquarissage)))
        Assert.Equal("Equarrisseur", EquarissageEtablissement.GetEtablissementEquarissage(etab.IdEtablissementEquarissage).NomEtablissement)
        Assert.Contains(EquarissageEtablissementCollection.Load(), Function(e) e.IdEtablissementEquarissage = etab.IdEtablissementEquarissage)

        etab.NomEtablissement = "Renomme"
        doc.Notes = "avenant"
        ' The second save updates in place: the new name and note are stored, and the
        ' establishment still has one row.
        Assert.True(etab.SaveToDatabase())
        Assert.Equal("Renomme", CStr(Db.Exec("SELECT NomEtablissement FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0", etab.IdEtablissementEquarissage)))
        Assert.Equal("avenant", CStr(Db.Exec("SELECT Notes FROM ref.EQUA_DOCUMENT WHERE IdDocument = @p0", doc.IdDocument)))
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0", etab.IdEtablissementEquarissage)))
    End Sub

    <Fact>
    Public Sub Etablissement_SuppressionRefuseeTantQuIlEstUtilise()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2020#, Nothing)
        Dim insee As String = Cle("Z", 5)
        ' A commune row attached directly to the establishment keeps it in use.
        InsererCommune(insee, etab.IdEtablissementEquarissage, #1/1/2020#, Nothing)

        ' Deletion is refused with a message naming the establishment's code, and the row stays in
        ' place.
        Assert.False(etab.Delete())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("'" & etab.IdEtablissementEquarissage & "' ne peut être supprimé"))
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0", etab.IdEtablissementEquarissage)))

        Db.Exec("DELETE FROM ref.EQUA_COMMUNE WHERE CodeInsee = @p0", insee)
        ' Once the commune row is gone, the deletion succeeds.
        Assert.True(etab.Delete())
        Assert.Equal(0, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0", etab.IdEtablissementEquarissage)))
    End Sub

    <Fact>
    Public Sub Etablissement_DatesIncoherentes_Refusees()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2020#, Nothing)
        ' Adds a document valid from the establishment's first day, with no end.
        InsererDocument(etab.IdEtablissementEquarissage, "doc", #1/1/2020#, Nothing)

        ' An end of activity before the start of activity is refused.
        etab.DateFinActivite = #12/31/2019#
        Assert.False(etab.SaveToDatabase())
        ' The document has no end: an end of activity leaves it outside.
        etab.DateFinActivite = #12/31/2030#
        Assert.False(etab.SaveToDatabase())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("cet établissement d'équarissage est incompatible"))
        ' The row still has no end of activity, so neither refused save wrote anything.
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = @p0 AND DtFinActivite IS NULL", etab.IdEtablissementEquarissage)))
    End Sub

#End Region

#Region " Communes équarries "

    <Fact>
    Public Sub Commune_ADateEtParCheptel()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2010#, Nothing)
        Dim insee As String = Cle("Z", 5)
        ' The commune first belongs to an establishment coded "AUTRE", then, with no gap, to the
        ' test's establishment.
        InsererCommune(insee, "AUTRE", #1/1/2010#, #12/31/2019#)
        InsererCommune(insee, etab.IdEtablissementEquarissage, #1/1/2020#, Nothing)

        ' A date inside the first period picks "AUTRE".
        Assert.Equal("AUTRE", EquarissageCommune.Load(insee, #6/1/2015#).CodeEtablissementEquarissage)
        ' A herd number made of the INSEE code plus "001" resolves to the commune's current period
        ' and to its establishment's name.
        Dim com As EquarissageCommune = EquarissageCommune.Load(New IdentifiantCheptel("FR", insee & "001"), #6/1/2024#)
        Assert.Equal("Equarrisseur test", com.NomEtablissementEquarissage)
        ' The open end reads back as Date.MinValue.
        Assert.Equal(Date.MinValue, com.DateFin)
        ' A date before every period gives Nothing.
        Assert.Null(EquarissageCommune.Load(insee, #1/1/2000#))
    End Sub

    <Fact>
    Public Sub CommuneCollection_QuatreListes()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2010#, Nothing)
        Dim id As String = etab.IdEtablissementEquarissage
        Dim insee As String = Cle("Z", 5)
        ' Two periods for one commune and one closed period for a second commune, all under the
        ' same establishment.
        InsererCommune(insee, id, #1/1/2010#, #12/31/2019#)
        InsererCommune(insee, id, #1/1/2020#, Nothing)
        InsererCommune(Cle("Z", 5), id, #1/1/2010#, #12/31/2014#)

        ' The full list and the list for the INSEE code both hold the commune's two periods.
        Assert.Equal(2, EquarissageCommuneCollection.Load().Where(Function(c) c.CodeInsee = insee).Count())
        Assert.Equal(2, EquarissageCommuneCollection.Load(insee).Count)
        ' Loading per establishment lists all three periods. At a given date only the periods
        ' covering it remain, here the first commune's first period, because the second commune's
        ' period ended earlier.
        Assert.Equal(3, EquarissageCommuneCollection.Load(etab).Count)
        Assert.Equal(insee, EquarissageCommuneCollection.Load(etab, #6/1/2016#).Single().CodeInsee)
    End Sub

    <Fact>
    Public Sub Commune_ChevauchementEtIncoherence_RefusesSauveeAvecFinOuverte()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2010#, Nothing)
        Dim insee As String = Cle("Z", 5)
        ' Adds an existing closed period for the commune.
        InsererCommune(insee, etab.IdEtablissementEquarissage, #1/1/2010#, #12/31/2019#)

        Dim com As New EquarissageCommune()
        com.CodeInsee = insee
        com.CodeEtablissementEquarissage = etab.IdEtablissementEquarissage
        ' A start inside the existing period overlaps it and is refused.
        com.DateDebut = #6/1/2019#
        Assert.False(com.SaveToDatabase())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("avec les autres p"))
        ' Attached to an establishment whose activity starts after the commune's start date, the
        ' save is refused with the attachment message.
        com.CodeEtablissementEquarissage = NouvelEtablissement(#1/1/2021#, Nothing).IdEtablissementEquarissage
        com.DateDebut = #1/1/2020#
        Assert.False(com.SaveToDatabase())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("auquel elle est rattach"))

        ' Back under the first establishment and starting after the closed period, the save
        ' succeeds with an open end.
        com.CodeEtablissementEquarissage = etab.IdEtablissementEquarissage
        Assert.True(com.SaveToDatabase())
        com.DateDebut = #2/1/2020#
        ' Changing the start and saving again updates the same row, which leaves two rows for the
        ' commune.
        Assert.True(com.SaveToDatabase())
        Assert.Equal(1, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_COMMUNE WHERE IdCommune = @p0 AND DtDebut = '2020-02-01' AND DtFin IS NULL", com.IdCommune)))
        Assert.Equal(2, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_COMMUNE WHERE CodeInsee = @p0", insee)))
    End Sub

#End Region

#Region " Documents d'équarissage "

    <Fact>
    Public Sub DocumentCollection_ToutesParEtablissementEtEnVigueur()
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2010#, Nothing)
        Dim id As String = etab.IdEtablissementEquarissage
        ' One closed document and one still valid, both inserted directly.
        InsererDocument(id, "ancien", #1/1/2010#, #12/31/2019#)
        InsererDocument(id, "actuel", #1/1/2020#, Nothing)

        Assert.Equal(2, EquarissageDocumentCollection.Load().Where(Function(d) d.CodeEtablissementEquarissage = id).Count())
        ' Loading per establishment returns both documents, the older one first.
        Assert.Equal({"ancien", "actuel"}, EquarissageDocumentCollection.Load(etab).Select(Function(d) d.NomDocument))
        ' At a given date only the document valid then is returned.
        Assert.Equal("actuel", EquarissageDocumentCollection.Load(etab, #6/1/2024#).Single().NomDocument)
    End Sub

    <Fact>
    Public Sub Document_ValidationPuisEnregistrementModificationSuppression()
        ' The establishment has a closing date, so its document must end by then.
        Dim etab As EquarissageEtablissement = NouvelEtablissement(#1/1/2020#, #12/31/2030#)
        Dim doc As New EquarissageDocument(etab)
        doc.NomDocument = "convention.pdf"
        doc.CheminDocument = "/docs/convention.pdf"
        doc.DateDebutValidite = #1/1/2021#
        ' An end before the start is refused.
        doc.DateFinValidite = #12/31/2020#
        Assert.False(doc.SaveToDatabase())
        ' Open end while the establishment closes in 2030.
        doc.DateFinValidite = Nothing
        Assert.False(doc.SaveToDatabase())
        Assert.Contains(UserMessage.Messages.ToArray(), Function(m) m.Contains("ce document est incompatible"))

        doc.DateFinValidite = #12/31/2025#
        ' An end within the establishment's activity is accepted, and the document is stored under
        ' the establishment's code.
        Assert.True(doc.SaveToDatabase())
        Assert.Equal(etab.IdEtablissementEquarissage, CStr(Db.Exec("SELECT CdEtabEquarissage FROM ref.EQUA_DOCUMENT WHERE IdDocument = @p0", doc.IdDocument)))
        ' The edit is saved in place, and Delete then removes the row.
        doc.Notes = "lu"
        Assert.True(doc.SaveToDatabase())
        Assert.Equal("lu", CStr(Db.Exec("SELECT Notes FROM ref.EQUA_DOCUMENT WHERE IdDocument = @p0", doc.IdDocument)))
        Assert.True(doc.Delete())
        Assert.Equal(0, CInt(Db.Exec("SELECT COUNT(*) FROM ref.EQUA_DOCUMENT WHERE IdDocument = @p0", doc.IdDocument)))
    End Sub

#End Region

End Class
