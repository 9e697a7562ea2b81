Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Editions.Publipostages
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Elevage.UI
Imports Lordaren.Elevage.UIWorkers
Imports Lordaren.Facturation.Objets.Extractions
Imports Lordaren.InterServices.Objets

''' <summary>
''' Edition history, follow-ups, templates, mailings and the edition screens' workers, on MariaDB. The
''' mailings print to the PDF queue: not at the same time as PrintTests, which reads the queue's files.
''' </summary>
<Collection("Impressions")>
Public Class EditionsTests

    ''' <summary>The service provider, and the organisme of the shipped templates (db/editions.sql).</summary>
    Private Shared Sub Preparer()
        ' UseServices returns at once when the provider is already set, so every test can call
        ' Preparer.
        Db.UseServices()
        ' INSERT IGNORE leaves an existing GDS68 row alone, so the call can be repeated across
        ' tests and runs.
        Db.Exec("INSERT IGNORE INTO dbo.ORGANISME VALUES ('GDS68', 'GDS du Haut-Rhin', 1)")
    End Sub

    ''' <summary>A herd of the department in the bovine category, with N98 tags in stock or not.</summary>
    Private Shared Function NouveauCheptel(dept As String, Optional categorie As String = Nothing, Optional stock As Boolean = True) As Cheptel
        ' A Nothing categorie binds as NULL through Db.Exec. The herd then has no bovine category,
        ' which the mass search tests rely on.
        Dim numero As String = PrintTests.NouveauNumero(dept)
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, DenominationCourte, Commune, CategorieCheptelBovin) VALUES ('FR', @p0, 'GAEC DES EDITIONS', 'EDITIONS', 'COLMAR', @p1)", numero, categorie)
        Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel("FR", numero))
        ' Three N98 tags are attributed six months ago. stock:=False leaves the herd without tags,
        ' which the mailing tests use to check which herds get printed.
        If stock Then PrintTests.InsererStockN98(chept, 3, Date.Today.AddMonths(-6))
        Return chept
    End Function

    ''' <summary>A history of the herd for template 1, with one follow-up per edition date (each awaiting a reply); gives its id.</summary>
    Private Shared Function InsererEdition(chept As Cheptel, an As Annee, ParamArray editions As Date()) As Integer
        Dim numero As String = chept.NumeroCheptel.Numero
        ' The history is tied to template 1 with TypeEdition 1. ExtLinkID is the herd number read
        ' as an integer, and the year is stored in its two-digit notation. LAST_INSERT_ID is
        ' returned as the id.
        Dim id As Integer = CInt(Db.Exec("INSERT INTO ede.EDI_HISTO (NumeroTiers, TypeTiers, CdEdition, TypeEdition, ExtLinkID, ExtLinkType, CdAnnee, CdOrganisme) " &
                                         "VALUES (@p0, 1, 1, 1, @p1, 1, @p2, 'GDS68'); SELECT LAST_INSERT_ID();", numero, CInt(numero), an.Notation2Chiffres))
        ' The rank is the date's index, so two dates give rank 0 for the first and rank 1 for the
        ' second, the latest. SuiviReponse 1 marks each follow-up as awaiting a reply.
        For rang As Integer = 0 To editions.Length - 1
            Db.Exec("INSERT INTO ede.EDI_HISTO_SUIVI (CdEditHisto, Rang, DtHeEdition, SuiviReponse) VALUES (@p0, @p1, @p2, 1)", id, rang, editions(rang))
        Next
        Return id
    End Function

    ''' <summary>
    ''' COUNT(*) comes back through ExecuteScalar as a Long, which is why callers compare with 0L
    ''' and 1L.
    ''' </summary>
    Private Shared Function Valeur(sql As String, ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    <Fact>
    Public Sub EditHisto_EnregistreChargeListeEtSupprimeAvecSesSuivis()
        Preparer()
        Dim chept As Cheptel = NouveauCheptel("68")
        ' ExternalLink carries the herd number as an integer with LinkedObject.Cheptel.
        ' Load(ExternalLink) and the collection loads below find the history by that link.
        Dim edit As New EditHistoElevage() With {.Tiers = chept, .Annee = New Annee(2041), .CodeOrganisme = "GDS68", .CodeModele = IdPublipostage.ListeVerifN98,
                                                 .TypeEdition = ModeEdition.Ponctuelle, .ExternalLink = New EditLinkedObjectElevage(CInt(chept.NumeroCheptel.Numero), LinkedObject.Cheptel)}
        ' The follow-up is added to the history before the save, so one SaveToDatabase writes both
        ' rows.
        edit.AddSuivi(New EditHistoSuiviElevage() With {.DateHeureEdition = Date.Now, .SuiviReponse = True})
        Assert.True(edit.SaveToDatabase())

        ' The reloaded history fills values from related rows: the herd's denomination, the GDS68
        ' long label and the shipped template's title.
        Dim lu As EditHistoElevage = EditHistoElevage.Load(edit.Id)
        Assert.Equal(chept.NumeroCheptel.Numero, lu.CodeExterne)
        Assert.Equal("GAEC DES EDITIONS", lu.DenominationTiers)
        Assert.Equal(chept.NumeroCheptel, lu.LinkedCheptel.NumeroCheptel)
        Assert.Equal(2041, lu.Annee.AnneeNumber)
        Assert.Equal("GDS du Haut-Rhin", lu.LibelleOrganismeNomLong)
        Assert.Equal("Vérification du stock de boucles N98", lu.Modele.Titre)
        Assert.Equal(ModeEdition.Ponctuelle, lu.TypeEdition)
        Assert.True(lu.Suivis.Single().SuiviReponse)
        ' The same single history is reached by its link, by the herd, by the herd and organisme,
        ' and by template and mode.
        Assert.Equal(edit.Id, EditHistoElevage.Load(lu.ExternalLink).Id)
        Assert.Equal(edit.Id, EditHistoElevageCollection.Load(lu.ExternalLink).Single().Id)
        Assert.Equal(edit.Id, EditHistoElevageCollection.Load(chept).Single().Id)
        Assert.Equal(edit.Id, EditHistoElevageCollection.Load(chept, lu.Organisme).Single().Id)
        Assert.Contains(EditHistoElevageCollection.Load(IdPublipostage.ListeVerifN98, ModeEdition.Ponctuelle), Function(e) e.Id = edit.Id)

        ' Delete takes the follow-ups with it, leaving no EDI_HISTO_SUIVI row for the id.
        Assert.True(lu.Delete())
        Assert.Null(EditHistoElevage.Load(edit.Id))
        Assert.Equal(0L, Valeur("SELECT COUNT(*) FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = @p0", edit.Id))
    End Sub

    <Fact>
    Public Sub EditHisto_SansAnneeOuOrganisme_NEstPasEnregistre()
        Preparer()
        ' With no Annee the save is refused and the reason goes to UserMessage.Messages.
        Dim edit As New EditHistoElevage() With {.Tiers = NouveauCheptel("68", stock:=False), .CodeOrganisme = "GDS68", .CodeModele = 1}
        Assert.False(edit.SaveToDatabase())
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("L'année de cette édition historisée est obligatoire"))
        edit.Annee = New Annee(2041)
        ' The year is now set but "ZZZZZ" is not in ORGANISME, so the save is still refused and Id
        ' stays 0.
        edit.CodeOrganisme = "ZZZZZ"
        Assert.False(edit.SaveToDatabase())
        Assert.Equal(0, edit.Id)
    End Sub

    <Fact>
    Public Sub SuivisEtVues_ChargesEnregistresEtVusParRangDuPlusRecent()
        Preparer()
        Dim chept As Cheptel = NouveauCheptel("68", stock:=False)
        ' Dates 40 and 10 days back give rank 0 and rank 1.
        Dim id As Integer = InsererEdition(chept, New Annee(2042), Date.Today.AddDays(-40), Date.Today.AddDays(-10))

        ' Rank 1 is the later date. RangMaximum is the highest rank of the history (1), and
        ' EstDernierRang holds only for that rank.
        Dim suivi As EditHistoSuiviElevage = EditHistoSuiviElevage.Load(id, 1)
        Assert.Equal(Date.Today.AddDays(-10), suivi.DateHeureEdition)
        Assert.Equal(1, suivi.RangMaximum)
        Assert.True(suivi.EstDernierRang)
        Assert.False(EditHistoSuiviElevage.Load(id, 0).EstDernierRang)
        suivi.CodeReponse = "OK"
        Assert.True(suivi.SaveToDatabase())
        ' The collection is read back by position. Index 1 holds the rank 1 follow-up saved just
        ' above.
        Assert.Equal("OK", EditHistoSuiviElevageCollection.Load(id)(1).CodeReponse)

        Dim vues As EditHistoViewElevageCollection = EditHistoViewElevageCollection.Load(chept)
        ' Views come most recent first, so the ranks read {1, 0}.
        Assert.Equal({1, 0}, vues.Select(Function(v) CInt(v.Rang)))
        Assert.Equal("GAEC DES EDITIONS", vues(0).DenominationTiers)
        Assert.Equal(2, EditHistoViewElevageCollection.Load(vues(0).ExternalLink).Count)
        Assert.Equal(Date.Today.AddDays(-40), EditHistoViewElevage.Load(id, 0).DateHeureEdition)
        Dim edit As EditHistoElevage = EditHistoElevage.Load(id)
        ' Reading the history's views does not mark it Modified.
        Assert.Equal(2, edit.EditHistoViewCollection.Count)
        Assert.Equal(DataState.Persistent, edit.DataState)

        ' InsererEdition writes TypeEdition 1, and the history is listed under ModeEdition.Masse.
        ' Each of its two ranks appears as a separate view.
        Assert.Single(EditHistoElevageCollection.Load(IdPublipostage.ListeVerifN98, ModeEdition.Masse), Function(e) e.Id = id)
        Assert.Equal({0, 1}, EditHistoViewElevageCollection.Load(IdPublipostage.ListeVerifN98, ModeEdition.Masse).Where(Function(v) v.Id = id).Select(Function(v) CInt(v.Rang)).OrderBy(Function(r) r))
        ' A history with no follow-up also reports RangMaximum 0, the same as a history with a
        ' single rank 0.
        Assert.Equal(0, New EditHistoSuiviElevage() With {.CodeEditHisto = InsererEdition(chept, New Annee(2042))}.RangMaximum)
    End Sub

    <Fact>
    Public Sub VueDelete_SeulLeDernierRang_RouvreLeSuiviPrecedentPuisSupprimeLHistorique()
        Preparer()
        Dim chept As Cheptel = NouveauCheptel("68", stock:=False)
        Dim id As Integer = InsererEdition(chept, New Annee(2043), Date.Today.AddDays(-40), Date.Today.AddDays(-10))
        ' Rank 0 gets the 'RE' code and a reply date, as it would once a later follow-up closes
        ' it.
        Db.Exec("UPDATE ede.EDI_HISTO_SUIVI SET CdReponse = 'RE', DtReponse = NOW() WHERE CdEditHisto = @p0 AND Rang = 0", id)

        ' Only the latest rank can be deleted. Rank 0 is refused while rank 1 exists, and the
        ' refusal is reported as a message.
        Assert.False(EditHistoViewElevage.Load(id, 0).Delete())
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("n'est pas la dernière en date"))
        ' Deleting rank 1 leaves one row and clears the reply date on rank 0, which reopens the
        ' earlier follow-up.
        Assert.True(EditHistoViewElevage.Load(id, 1).Delete())
        Assert.Equal(1L, Valeur("SELECT COUNT(*) FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = @p0", id))
        Assert.True(Valeur("SELECT DtReponse FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = @p0 AND Rang = 0", id) Is DBNull.Value)

        ' Deleting the last remaining rank removes the whole history.
        Assert.True(EditHistoViewElevage.Load(id, 0).Delete())
        Assert.Null(EditHistoElevage.Load(id))
    End Sub

    <Fact>
    Public Sub Catalogue_ModeleParIdEtModelesDeLAnneeOrganismeEtMode()
        ' Template 1 is the one shipped in the database and loaded through the catalogue.
        Dim modele As ElevageModeleEdition = ElevageEditionsCatalogue.NewInstance().GetEdition(IdPublipostage.ListeVerifN98)
        Assert.Equal(GetType(PublipostageCheptel), modele.TypePublipostage)
        Assert.Equal(TypeDocEdit.Etat, modele.TypeDocument)
        Assert.Contains(modele.Annees, Function(a) a = Date.Today.Year)
        Dim copie As ElevageModeleEdition = CType(modele.Copy(), ElevageModeleEdition)
        Assert.Equal({modele.Titre, modele.CodeOrganisme}, {copie.Titre, copie.CodeOrganisme})
        Assert.Equal(modele.Annees.Count, copie.Annees.Count)
        ' An unknown id gives Nothing rather than an exception.
        Assert.Null(ElevageEditionsCatalogue.NewInstance().GetEdition(-1))

        ' The organisme code is new, so the two templates inserted below are the only ones
        ' GetEditions can find for it.
        Dim org As String = "E" & Guid.NewGuid().ToString("N").Substring(0, 4).ToUpperInvariant()
        Dim id As Integer = New Random().Next(1000, 1000000)
        ' Template id ('Masse') covers 2020 to 2022, and id + 1 ('Réponse') starts in 2020 with no
        ' end year. Of the four flags before the type name, the first is set only for 'Masse' and
        ' the last only for 'Réponse'.
        Db.Exec("INSERT INTO ede.EDI_MODELE VALUES (@p0, 'Masse', 1, 1, @p1, 2020, 2022, 1, 0, 0, 0, @p2), (@p0 + 1, 'Réponse', 1, 1, @p1, 2020, NULL, 0, 0, 0, 1, @p2)",
                id, org, GetType(PublipostageCheptel).AssemblyQualifiedName)
        Dim catalogue As ElevageEditionsCatalogue = ElevageEditionsCatalogue.NewInstance()
        ' 2021 lies in the 'Masse' range and matches its flag. 'Réponse' is left out because its
        ' flag is not requested.
        Assert.Equal({"Masse"}, catalogue.GetEditions(New Annee(2021), org, True, False, False, False).Select(Function(m) m.Titre))
        ' 2023 is after the 2022 end year of 'Masse'.
        Assert.Empty(catalogue.GetEditions(New Annee(2023), org, True, False, False, False))
        ' 2019 is before the 2020 start year of both templates.
        Assert.Empty(catalogue.GetEditions(New Annee(2019), org, False, False, False, True))
        ' With every flag requested in 2023, only the open-ended 'Réponse' remains. The dictionary
        ' is keyed by template id.
        Dim reponses As New ElevageModeleEditionDictionary(catalogue.GetEditions(New Annee(2023), org, True, True, True, True))
        Assert.Equal("Réponse", reponses(id + 1).Titre)
        Assert.Equal(1, reponses.Count)
    End Sub

    <Fact>
    Public Sub EditionMasse_ListeLesModelesChercheParDepartementEtCategorieEtImprimeLaSelection()
        Preparer()
        ' The worker resolves its dependencies from the provider that Preparer set.
        Dim worker As New EditionMasseElevageUIWorker(GallaTor.Objets.Core.BaseEntity.Services)
        Dim an As New Annee(2044)
        ' GDS68 has exactly one template for 2044, the N98 check.
        Dim modeles As IEnumerable(Of BaseModeleEdition) = worker.LoadEditions(an, Organisme.Load("GDS68"))
        Assert.Equal({"Vérification du stock de boucles N98"}, modeles.Select(Function(m) m.Titre))
        ' Four herds: two in 68 and CPLV, one with tags and one without, plus one in another
        ' category and one in another department.
        Dim avecStock As Cheptel = NouveauCheptel("68", "CPLV")
        Dim sansStock As Cheptel = NouveauCheptel("68", "CPLV", stock:=False)
        Dim autreCategorie As Cheptel = NouveauCheptel("68", "CPV")
        Dim autreDept As Cheptel = NouveauCheptel("67", "CPLV")

        worker.LoadPublipostage(modeles.Single(), an)
        ' The search keeps both 68 CPLV herds whatever their tag stock, and leaves out the other
        ' category and the other department.
        worker.RechercherMasse(0, Departement.HautRhin, False, False, False, True)
        Dim trouves As List(Of String) = worker.Items.Cast(Of Cheptel)().Select(Function(c) c.NumeroCheptel.Numero).ToList()
        Assert.Contains(avecStock.NumeroCheptel.Numero, trouves)
        Assert.Contains(sansStock.NumeroCheptel.Numero, trouves)
        Assert.DoesNotContain(autreCategorie.NumeroCheptel.Numero, trouves)
        Assert.DoesNotContain(autreDept.NumeroCheptel.Numero, trouves)
        worker.SelectAll()
        Assert.All(worker.Items.Cast(Of Cheptel)(), Sub(c) Assert.True(c.Selected))
        worker.SelectNone()
        For Each c As Cheptel In worker.Items
            ' Only the two 68 CPLV herds stay selected. Other herds from earlier tests may also
            ' match and are deselected here.
            c.Selected = (c.NumeroCheptel.Equals(avecStock.NumeroCheptel) OrElse c.NumeroCheptel.Equals(sansStock.NumeroCheptel))
        Next

        ' Of the two selected herds, Imprimer returns 1. Only the herd with tags gets a history,
        ' stored as Masse, year 2044 and template 1 with a follow-up awaiting reply. The herd
        ' without tags gets none.
        Assert.Equal(1, worker.Publipostage.Imprimer(ModeEdition.Masse))
        Dim edit As EditHistoElevage = EditHistoElevageCollection.Load(avecStock).Single()
        Assert.Equal({CInt(ModeEdition.Masse), 2044, 1}, {CInt(edit.TypeEdition), edit.Annee.AnneeNumber, edit.CodeModele})
        Assert.True(edit.Suivis.Single().SuiviReponse)
        Assert.Empty(EditHistoElevageCollection.Load(sansStock))
    End Sub

    <Fact>
    Public Sub EditionPonctuelle_AjouteUneFoisEtRetireLeCheptelDuTiers()
        Preparer()
        Dim worker As New EditionPonctuelleElevageUIWorker(GallaTor.Objets.Core.BaseEntity.Services)
        Dim an As New Annee(2045)
        Dim modeles As ElevageModeleEditionCollection = CType(worker.LoadEditions(an, Organisme.Load("GDS68")), ElevageModeleEditionCollection)
        worker.LoadPublipostage(modeles.Single(), an)
        Dim tiers As Tiers = NouveauCheptel("68", stock:=False)
        worker.Ajouter(tiers)
        ' Adding the same herd a second time leaves a single item.
        worker.Ajouter(tiers)
        Assert.Equal(tiers.IdentifiantTiers, CType(worker.Items.Cast(Of Cheptel)().Single(), Tiers).IdentifiantTiers)
        worker.Supprimer(CType(worker.Items(0), Tiers))
        Assert.Empty(worker.Items)
    End Sub

    <Fact>
    Public Sub EditionRelances_ChercheLesEditionsSansReponseAncienneEtImprimeUneRelanceQuiFermeLaPrecedente()
        Preparer()
        Dim an As New Annee(2046)
        Dim chept As Cheptel = NouveauCheptel("68")
        ' For 2046 there are two editions 30 and 20 days old and one 2 days old, the first and the
        ' last on the same herd.
        Dim ancienne As Integer = InsererEdition(chept, an, Date.Now.AddDays(-30))
        Dim ancienne2 As Integer = InsererEdition(NouveauCheptel("68", stock:=False), an, Date.Now.AddDays(-20))
        Dim recente As Integer = InsererEdition(chept, an, Date.Now.AddDays(-2))
        Dim worker As New EditionRelancesElevageUIWorker(GallaTor.Objets.Core.BaseEntity.Services)
        worker.LoadPublipostage(CType(worker.LoadEditions(an, Organisme.Load("GDS68")), ElevageModeleEditionCollection).Single(), an)

        ' With 1 as the first argument one item is found. With 0 both older editions are found and
        ' the 2-day-old one is not.
        worker.RechercheRelance(1, 15)
        Assert.Single(worker.Items)
        worker.RechercheRelance(0, 15)
        Dim ids As List(Of Integer) = worker.Items.Cast(Of EditHistoElevage)().Select(Function(e) e.Id).ToList()
        Assert.True(ids.Contains(ancienne) AndAlso ids.Contains(ancienne2) AndAlso Not ids.Contains(recente))
        worker.SelectAll()
        For Each e As EditHistoElevage In worker.Items
            ' Only the 30-day-old history stays selected, so one reminder is printed.
            e.Selected = (e.Id = ancienne)
        Next

        ' The reminder adds rank 1 and closes rank 0 with code 'RE' and a reply date. The new rank
        ' has no code and no date, and both ranks await a reply.
        Assert.Equal(1, worker.Publipostage.ImprimerRelances())
        Dim suivis As EditHistoSuiviElevageCollection = EditHistoSuiviElevageCollection.Load(ancienne)
        Assert.Equal({"RE", ""}, suivis.Select(Function(s) If(s.CodeReponse, "")))
        Assert.NotEqual(Date.MinValue, suivis(0).DateReponse)
        Assert.Equal({True, True}, suivis.Select(Function(s) s.SuiviReponse))
        Assert.Equal(Date.MinValue, suivis(1).DateReponse)
        ' The recent history keeps its single follow-up.
        Assert.Single(EditHistoSuiviElevageCollection.Load(recente))
    End Sub

    <Fact>
    Public Sub EnregistreReponses_NonReponsesDuDepartementReponseEtReedition()
        Preparer()
        Dim an As New Annee(2047)
        Dim chept68 As Cheptel = NouveauCheptel("68")
        ' Both editions are 3 days old and differ only by department.
        Dim id68 As Integer = InsererEdition(chept68, an, Date.Now.AddDays(-3))
        Dim id67 As Integer = InsererEdition(NouveauCheptel("67", stock:=False), an, Date.Now.AddDays(-3))
        Dim worker As New EnregistreReponsesElevageUIWorker(GallaTor.Objets.Core.BaseEntity.Services)
        worker.LoadPublipostage(CType(worker.LoadEditions(an, Organisme.Load("GDS68")), ElevageModeleEditionCollection).Single(), an)

        ' HautRhin keeps only the 68 edition, while NonDefini applies no department filter and
        ' returns both.
        worker.RechercheNonReponse(Departement.HautRhin)
        Dim ids As List(Of Integer) = worker.Items.Cast(Of EditHistoViewElevage)().Select(Function(v) v.Id).ToList()
        Assert.True(ids.Contains(id68) AndAlso Not ids.Contains(id67))
        worker.RechercheNonReponse(Departement.NonDefini)
        ids = worker.Items.Cast(Of EditHistoViewElevage)().Select(Function(v) v.Id).ToList()
        Assert.True(ids.Contains(id68) AndAlso ids.Contains(id67))
        worker.SelectNone()
        Dim vue As EditHistoViewElevage = worker.Items.Cast(Of EditHistoViewElevage)().First(Function(v) v.Id = id68)
        vue.Selected = True
        ' The code is written only to the selected view: 68 gets "OK" and 67 keeps Nothing.
        worker.EnregistreReponse("OK")
        Assert.Equal("OK", EditHistoSuiviElevage.Load(id68, 0).CodeReponse)
        Assert.Null(EditHistoSuiviElevage.Load(id67, 0).CodeReponse)

        ' Reedition of the answered edition adds no rank, so one follow-up remains.
        worker.Reedition(vue)
        Assert.Single(EditHistoSuiviElevageCollection.Load(id68))
    End Sub

    <Fact>
    Public Sub HistoriqueEditions_CherchePlusRecentesDAbordChargeLeModeleEnregistreEtReedite()
        Preparer()
        Dim chept As Cheptel = NouveauCheptel("68")
        Dim id As Integer = InsererEdition(chept, New Annee(2048), Date.Today.AddDays(-40), Date.Today.AddDays(-10))
        Dim worker As New HistoriqueEditionsElevageUIWorker(GallaTor.Objets.Core.BaseEntity.Services)

        ' The search returns views latest first: −10 days, then −40.
        Dim vues As EditHistoViewElevageCollection = CType(worker.RechercheEditions(chept), EditHistoViewElevageCollection)
        Assert.Equal({Date.Today.AddDays(-10), Date.Today.AddDays(-40)}, vues.Select(Function(v) v.DateHeureEdition))
        ' Loading the mailing from a view takes its year (2048) and the template's mailing type.
        worker.LoadPublipostage(vues(0))
        Assert.Equal(2048, worker.Publipostage.Annee.AnneeNumber)
        Assert.IsType(Of PublipostageCheptel)(worker.Publipostage)
        ' TypeEdition is changed through the view's EditHisto, and UpdateEdition writes it to
        ' EDI_HISTO.
        vues(0).EditHisto.TypeEdition = ModeEdition.Relance
        Assert.True(worker.UpdateEdition(vues(0)))
        Assert.Equal(CInt(ModeEdition.Relance), CInt(Valeur("SELECT TypeEdition FROM ede.EDI_HISTO WHERE IdEditHisto = @p0", id)))
        worker.Reedition(vues(0))
        ' A herd with no history gives an empty result.
        Assert.Empty(CType(worker.RechercheEditions(NouveauCheptel("68", stock:=False)), EditHistoViewElevageCollection))
    End Sub

    <Fact>
    Public Sub BilanBoucBovinElec_MailingDeLAnneeAjouteImprimeEtRetireUnBilan()
        Preparer()
        ' The worker is given the mailing type, and its year starts at the current year.
        Dim worker As New BilanBoucBovinElecUIWorker(GallaTor.Objets.Core.BaseEntity.Services, GetType(PublipostageBilanBoucBovinElec))
        Assert.Equal(Date.Today.Year, worker.Publipostage.Annee.AnneeNumber)
        Dim chept As Cheptel = NouveauCheptel("68", stock:=False)
        Dim bilan As New BilanBoucBovinElec(chept.NumeroCheptel, New Periode(#1/1/2024#, #12/31/2024#), New Lordaren.Facturation.Process.Extractions.DecompteBoucles())
        worker.Ajouter(bilan)
        ' Adding the same report twice keeps a single item.
        worker.Ajouter(bilan)
        worker.SelectAll()
        ' This history records the BilanBoucBovinElec template and the current year. Unlike
        ' template 1, its follow-up does not await a reply.
        Assert.Equal(1, worker.Publipostage.Imprimer(ModeEdition.Ponctuelle))
        Dim edit As EditHistoElevage = EditHistoElevageCollection.Load(chept).Single()
        Assert.Equal({CInt(IdPublipostage.BilanBoucBovinElec), Date.Today.Year}, {edit.CodeModele, edit.Annee.AnneeNumber})
        Assert.False(edit.Suivis.Single().SuiviReponse)
        worker.Supprimer(bilan)
        Assert.Empty(worker.Items)
    End Sub

    <Fact>
    Public Sub TypeSubventionFam_ComboEtLibelles()
        Dim combo As New TypeSubventionFamComboItemCollection()
        ' The combo is filled in enum order with one converter label per value.
        For Each t As TypeSubventionFam In [Enum].GetValues(Of TypeSubventionFam)()
            combo.Add(t, TypeSubventionFamConverter.ToLibelle(t))
        Next
        ' Five labels follow the enum order, so index 2 is Montagne.
        Assert.Equal({"Pas de subvention", "Subv. FAM (Plaine)", "Subv. FAM (Montagne)", "Subv. FAM (Plaine + Montagne)", "Non défini"}, combo.Select(Function(i) i.Description))
        Assert.Equal(TypeSubventionFam.Montagne, combo(2).Id)
        ' A value outside the enum gives the "## ERROR ##" label instead of throwing.
        Assert.Equal("## ERROR ##", TypeSubventionFamConverter.ToLibelle(CType(99, TypeSubventionFam)))
    End Sub

End Class
