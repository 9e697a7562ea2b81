Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.ControlePerfLait

''' <summary>Contrôle laitier : bilans d'activité, zones, rattachements, temps de travail de référence.</summary>
Public Class ControlePerfLaitTests
    Implements IDisposable

    ''' <summary>
    ''' Delete actions registered by the data helpers. xUnit creates a new instance for each test
    ''' and disposes it afterwards, so these run once per test.
    ''' </summary>
    Private ReadOnly _Nettoyage As New List(Of Action)

    Public Sub New()
        ' Runs before each test, ahead of any database access made through the objects.
        Db.UseServices()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The actions run in the order they were registered.
        For Each a As Action In _Nettoyage
            a()
        Next
    End Sub

#Region "Données de test"

    ''' <summary>Un secteur neuf (numéro aléatoire) dont le contrôleur a pour code "12" + numéro.</summary>
    Private Function NouveauSecteur() As Secteur
        Dim num As String = String.Concat(Enumerable.Range(0, 3).Select(Function(i) "ABCDEFGHJKLMNPQRSTUVWXYZ0123456789"(Random.Shared.Next(34))))
        ' The controller code is "12" plus the sector number, for example "12K7B". The bilan rows
        ' written by Activite are keyed on this code.
        Db.Exec("INSERT INTO ede.SECTEUR_CL VALUES (@p0, @p1, 'MULLER', 'Jean')", num, "12" & num)
        ' Deletes the sector together with the activity, rate and zone-link rows keyed on its
        ' number or on its controller code, which also covers the rows that Activite and
        ' TauxActivite insert.
        _Nettoyage.Add(Sub()
                           Db.Exec("DELETE FROM ede.SECTEUR_CL WHERE NumSecteur = @p0", num)
                           Db.Exec("DELETE FROM stats.CL_BILAN_ACTIVITE WHERE Controleur = @p0", "12" & num)
                           Db.Exec("DELETE FROM ede.CL_TAUX_ACTIVITE_AGENT WHERE Secteur = @p0", num)
                           Db.Exec("DELETE FROM ede.CL_AGTS_ZONES WHERE Secteur = @p0", num)
                       End Sub)
        Return Secteur.GetSecteur(num)
    End Function

    Private Shared Sub Activite(sect As Secteur, typeActivite As String, annee As Integer, mois As Integer, minutes As Integer, nb As Integer)
        ' One bilan row holds the controller, activity type, year, month, total minutes, number of
        ' activities and a NOW() timestamp.
        Db.Exec("INSERT INTO stats.CL_BILAN_ACTIVITE VALUES (@p0, @p1, @p2, @p3, @p4, @p5, NOW())", sect.NumeroControleur, typeActivite, annee, mois, minutes, nb)
    End Sub

    ''' <summary>Journée de référence de 7 h du premier janvier de debut au 31 décembre de fin.</summary>
    Private Sub JourneeDeReference(debut As Integer, fin As Integer)
        ' 420 minutes is a 7-hour day. Exec returns LAST_INSERT_ID(), which is captured for the
        ' cleanup.
        Dim id As Object = Db.Exec("INSERT INTO ref.CL_TPS_TRAVAIL_JOUR (DtDebutValidite, DtFinValidite, TpsTravailJour) VALUES (@p0, @p1, 420); SELECT LAST_INSERT_ID();",
                                   New Date(debut, 1, 1), New Date(fin, 12, 31))
        _Nettoyage.Add(Sub() Db.Exec("DELETE FROM ref.CL_TPS_TRAVAIL_JOUR WHERE IdTpsTravailJour = @p0", id))
    End Sub

    Private Shared Sub TauxActivite(sect As Secteur, debut As Integer, fin As Integer, taux As Decimal)
        ' The rate is valid from January 1 of debut to December 31 of fin. These rows are removed
        ' by the sector's cleanup, not here.
        Db.Exec("INSERT INTO ede.CL_TAUX_ACTIVITE_AGENT VALUES ('E670', @p0, @p1, @p2, @p3)", sect.NumeroSecteur, New Date(debut, 1, 1), New Date(fin, 12, 31), taux)
    End Sub

    Private Function NouvelleZone() As ZoneCL
        ' Eight random hex characters keep the label unique, so it can be searched for in the full
        ' list.
        Dim z As New ZoneCL With {.Libelle = "Zone " & Guid.NewGuid().ToString("N").Substring(0, 8)}
        Assert.True(z.SaveToDatabase())
        Dim id As Integer = z.IdZoneCL
        _Nettoyage.Add(Sub() Db.Exec("DELETE FROM ede.CL_ZONES WHERE IdZoneCL = @p0", id))
        Return z
    End Function

    ''' <summary>Temps théorique du mois en minutes : jours ouvrés × 420 × taux 0,5.</summary>
    Private Shared Function Theorique(annee As Integer, mois As Integer) As Integer
        ' For a month with 22 working days: 22 × 420 × 0.5 = 4620 minutes. Since 420 × 0.5 = 210,
        ' the product is always a whole number.
        Return CInt(New Mois(annee, mois).NombreJoursOuvres * 420 * 0.5)
    End Function

    ''' <summary>
    ''' Lets the assertions compare durations as Integer?, with Nothing for a missing duration.
    ''' </summary>
    Private Shared Function Minutes(d As DureeActiviteCL) As Integer?
        If d Is Nothing Then Return Nothing
        Return d.TotalMinutes
    End Function

#End Region

    <Fact>
    Public Sub BilanActiviteCL_ChargeUnMoisEtLesCinqListes()
        Dim sect As Secteur = NouveauSecteur()
        ' Random.Next excludes its upper bound, so the year is between 1950 and 2009.
        Dim an As Integer = Random.Shared.Next(1950, 2010)
        Activite(sect, "TA", an, 3, 90, 2)
        Activite(sect, "TB", an, 3, 30, 1)
        Activite(sect, "TA", an + 1, 1, 60, 1)

        ' The month is passed as the string that Mois.ToString() produces.
        Dim b As BilanActiviteCL = BilanActiviteCL.Load(sect, New Mois(an, 3).ToString(), "TA")
        Assert.Equal(90, b.DureeActivite.TotalMinutes)
        Assert.Equal(CShort(2), b.NombreActivites)
        Assert.Equal(NomMois.Mars, b.NumeroMois)
        Assert.Equal(sect, b.Secteur)
        Assert.Equal("Jean MULLER", b.NomControleurComplet)
        ' April has no row, so Load returns Nothing.
        Assert.Null(BilanActiviteCL.Load(sect, New Mois(an, 4).ToString(), "TA"))

        ' Loading by year or by month returns rows for every controller, so the count is limited
        ' to this sector's controller.
        Dim miens = Function(c As BilanActiviteCLCollection) c.Where(Function(x) x.NumeroControleur = sect.NumeroControleur).Count()
        Assert.Equal(2, miens(BilanActiviteCLCollection.Load(New Annee(an))))
        Assert.Equal(2, miens(BilanActiviteCLCollection.Load(New Mois(an, 3).ToString())))
        ' Three rows for the sector across both years, two of them in year an.
        Assert.Equal(3, BilanActiviteCLCollection.Load(sect).Count)
        Assert.Equal(2, BilanActiviteCLCollection.Load(sect, New Annee(an)).Count)
        Assert.Equal({30}, BilanActiviteCLCollection.Load(sect, New Mois(an, 3).ToString()).Where(Function(x) x.TypeActivite = "TB").Select(Function(x) x.DureeActivite.TotalMinutes))
    End Sub

    <Fact>
    Public Sub BilanAnnuelActiviteCL_CalculeDureesCumulsEtSoldes()
        Dim sect As Secteur = NouveauSecteur()
        Dim an As Integer = Random.Shared.Next(1950, 2010)
        JourneeDeReference(an, an)
        TauxActivite(sect, an, an, 0.5D)
        ' January: TA 600 + TB 300 = 900 minutes; March: 1200; year: 2100.
        Activite(sect, "TA", an, 1, 600, 2)
        Activite(sect, "TB", an, 1, 300, 1)
        Activite(sect, "TA", an, 3, 1200, 3)
        Dim th As Integer() = Enumerable.Range(1, 12).Select(Function(m) Theorique(an, m)).ToArray()

        Dim b As BilanAnnuelActiviteCL = BilanAnnuelActiviteCL.Load(sect, New Annee(an), False)

        Assert.Equal(900, Minutes(b.JanvierDuree))
        ' February has no activity, so its duration is Nothing, not zero.
        Assert.Null(b.FevrierDuree)
        Assert.Equal(1200, Minutes(b.MarsDuree))
        Assert.Equal(2100, Minutes(b.AnneeDuree))
        ' The cumulative total carries forward through empty months: February stays at 900, and
        ' March is 900 + 1200 = 2100.
        Assert.Equal({900, 900, 2100, 2100}, {Minutes(b.JanvierCumul), Minutes(b.FevrierCumul), Minutes(b.MarsCumul), Minutes(b.AnneeCumul)})
        ' Solde is the duration minus the month's theoretical time; a month with no activity, such
        ' as February or December, gets minus the theoretical time.
        Assert.Equal(900 - th(0), Minutes(b.JanvierSolde))
        Assert.Equal(-th(1), Minutes(b.FevrierSolde))
        Assert.Equal(-th(11), Minutes(b.DecembreSolde))
        Assert.Equal(2100 - th.Sum(), Minutes(b.AnneeSolde))
        ' MarsCumulSolde is the cumulative duration up to March (2100) minus the theoretical time
        ' of January to March.
        Assert.Equal(2100 - th(0) - th(1) - th(2), Minutes(b.MarsCumulSolde))
        Assert.Equal(2100 - th.Sum(), Minutes(b.AnneeCumulSolde))
        Dim copie As BilanAnnuelActiviteCL = b.Copy()
        Assert.Equal({900, 1200, 2100}, {Minutes(copie.JanvierDuree), Minutes(copie.MarsDuree), Minutes(copie.MarsCumul)})
    End Sub

    <Fact>
    Public Sub BilanAnnuelActiviteCL_AjoutDUneListe_LaisseChaqueBilanMensuelIntact()
        Dim sect As Secteur = NouveauSecteur()
        Dim an As Integer = Random.Shared.Next(1950, 2010)
        JourneeDeReference(an, an)
        TauxActivite(sect, an, an, 0.5D)
        Activite(sect, "TA", an, 1, 600, 2)
        Activite(sect, "TB", an, 1, 300, 1)
        Dim bilans As BilanActiviteCLCollection = BilanActiviteCLCollection.Load(sect, New Annee(an))

        Dim b As New BilanAnnuelActiviteCL(sect, New Annee(an), False)
        ' The operator adds each monthly bilan of the collection to the annual one.
        b += bilans

        Assert.Equal(900, Minutes(b.JanvierDuree))
        ' Adding does not change the source bilans; they still hold 600 and 300.
        Assert.Equal({600, 300}, bilans.Select(Function(x) x.DureeActivite.TotalMinutes))
        Dim autre As Secteur = NouveauSecteur()
        Activite(autre, "TA", an, 2, 60, 1)
        ' Bilans from another sector are rejected with an InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() b.Add(BilanActiviteCLCollection.Load(autre)))
    End Sub

    <Fact>
    Public Sub BilanAnnuelActiviteCL_SansMoisCourant_LaisseLeMoisEnCoursDeCote()
        Dim sect As Secteur = NouveauSecteur()
        ' The "without current month" option depends on today's date, so the test uses the current
        ' year and month.
        Dim an As Integer = Date.Today.Year
        Dim mois As Integer = Date.Today.Month
        Dim nomMois As String = [Enum].GetName(GetType(NomMois), mois)
        JourneeDeReference(an, an)
        TauxActivite(sect, an, an, 0.5D)
        Activite(sect, "TA", an, mois, 500, 1)
        ' The January row is added only when the current month is not January, so it stays
        ' separate from the current-month row; avant is the expected annual total without the
        ' current month.
        If mois > 1 Then Activite(sect, "TA", an, 1, 100, 1)
        Dim avant As Integer = If(mois > 1, 100, 0)

        ' With True the current month is left out: its Duree and Solde are Nothing, and the annual
        ' total counts only the earlier months.
        Dim sans As BilanAnnuelActiviteCL = BilanAnnuelActiviteCL.Load(sect, New Annee(an), True)
        Dim avec As BilanAnnuelActiviteCL = BilanAnnuelActiviteCL.Load(sect, New Annee(an), False)

        ' CallByName reads the property whose name is the month's enum name plus a suffix, for
        ' example "Mai" & "Duree" gives MaiDuree.
        Assert.Null(CallByName(sans, nomMois & "Duree", CallType.Get))
        Assert.Null(CallByName(sans, nomMois & "Solde", CallType.Get))
        Assert.Equal(avant, Minutes(sans.AnneeDuree))
        Assert.Equal(500, Minutes(CallByName(avec, nomMois & "Duree", CallType.Get)))
        Assert.Equal(500 - Theorique(an, mois), Minutes(CallByName(avec, nomMois & "Solde", CallType.Get)))
        If mois < 12 Then
            ' Un mois pas encore commencé n'a pas de solde.
            Assert.Null(CallByName(avec, [Enum].GetName(GetType(NomMois), mois + 1) & "Solde", CallType.Get))
        End If
        ' When the only activity of the year is in the current month, leaving that month out
        ' leaves no bilan at all for the year, hence the empty expected array.
        Dim parAn = BilanAnnuelActiviteCLCollection.Load(sect, True).Where(Function(x) x.Annee.AnneeNumber = an).Select(Function(x) Minutes(x.AnneeDuree))
        Assert.Equal(If(mois > 1, {CType(100, Integer?)}, Array.Empty(Of Integer?)()), parAn)
    End Sub

    <Fact>
    Public Sub BilanAnnuelActiviteCLCollection_RegroupeParControleurOuParAnnee()
        Dim s1 As Secteur = NouveauSecteur()
        Dim s2 As Secteur = NouveauSecteur()
        Dim an As Integer = Random.Shared.Next(1950, 2010)
        ' The reference day and both rates cover years an and an + 1.
        JourneeDeReference(an, an + 1)
        TauxActivite(s1, an, an + 1, 0.5D)
        TauxActivite(s2, an, an + 1, 0.5D)
        Activite(s1, "TA", an, 1, 600, 2)
        Activite(s1, "TA", an, 2, 60, 1)
        Activite(s2, "TA", an, 1, 300, 1)
        Activite(s1, "TA", an + 1, 5, 120, 1)

        ' Loading by year returns every controller, so the result is limited to the two test
        ' sectors: s1 has 600 + 60 = 660 minutes, s2 has 300.
        Dim parControleur = BilanAnnuelActiviteCLCollection.Load(New Annee(an), False) _
            .Where(Function(x) x.Controleur = s1 OrElse x.Controleur = s2) _
            .OrderBy(Function(x) x.NumeroControleur).ToDictionary(Function(x) x.NumeroControleur, Function(x) Minutes(x.AnneeDuree))
        Assert.Equal(660, parControleur(s1.NumeroControleur))
        Assert.Equal(300, parControleur(s2.NumeroControleur))
        Assert.Equal(2, parControleur.Count)

        ' s1 has rows in two years, so grouping by year gives an and an + 1.
        Dim parAnnee = BilanAnnuelActiviteCLCollection.Load(s1, False).ToDictionary(Function(x) x.Annee.AnneeNumber)
        Assert.Equal({an, an + 1}, parAnnee.Keys.OrderBy(Function(k) k))
        Assert.Equal(660, Minutes(parAnnee(an).AnneeDuree))
        ' In year an + 1 only May has activity (120 minutes), so MaiCumulSolde is 120 minus the
        ' theoretical time of January to May.
        Assert.Equal(120 - Theorique(an + 1, 1) - Theorique(an + 1, 2) - Theorique(an + 1, 3) - Theorique(an + 1, 4) - Theorique(an + 1, 5),
                     Minutes(parAnnee(an + 1).MaiCumulSolde))
    End Sub

    <Fact>
    Public Sub DureeActiviteCL_CalculeSansToucherAuxOperandesEtLibelle()
        ' 1590 minutes is 26 h 30 min, or 1 day (24 h) 2 h 30 min. The second duration uses the
        ' Short overload.
        Dim d1 As New DureeActiviteCL(1590)
        Dim d2 As New DureeActiviteCL(CShort(1600))
        Assert.Equal(26, d1.TotalHeures)
        Assert.Equal(30, d1.Minutes)
        Assert.Equal("1 jour 2 heures 30 minutes", d1.LibelleDuree)
        ' 1590 + 1600 = 3190 and 1590 - 1600 = -10, and a negative duration is written "- 10
        ' minutes".
        Assert.Equal(3190, (d1 + d2).TotalMinutes)
        Assert.Equal(-10, (d1 - d2).TotalMinutes)
        Assert.Equal("- 10 minutes", (d1 - d2).ToString())
        ' The operators return new durations, and d1 still holds 1590.
        Assert.Equal(1590, d1.TotalMinutes)
        ' Nothing plus a duration gives Nothing.
        Assert.Null(CType(Nothing, DureeActiviteCL) + d1)
    End Sub

    <Fact>
    Public Sub InfoAnneeCL_DonneLesJoursOuvresDeChaqueMoisEtDeLAnnee()
        Dim info As InfoAnneeCL = InfoAnneeCL.LoadJoursOuvres("JO", New Annee(2024))
        ' The counts come back as strings, and the twelve months of 2024 add up to the annual 252.
        Assert.Equal({"22", "21", "21", "21", "19", "20", "23", "21", "21", "23", "19", "21"},
                     {info.Janvier, info.Fevrier, info.Mars, info.Avril, info.Mai, info.Juin, info.Juillet, info.Aout, info.Septembre, info.Octobre, info.Novembre, info.Decembre})
        Assert.Equal("252", info.InfoAnnee)
        Assert.Equal("21", info.Copy().Fevrier)
    End Sub

    <Fact>
    Public Sub ZoneCL_CreeListeChargeEtRenomme()
        Dim z As ZoneCL = NouvelleZone()
        Dim id As Integer = z.IdZoneCL
        Assert.True(id > 0)
        Assert.Contains(ZoneCLCollection.Load(), Function(x) x.IdZoneCL = id AndAlso x.Libelle = z.Libelle)
        Assert.Equal(z.Libelle, ZoneCL.Load(id).Libelle)
        Assert.Equal(z.Libelle, ZoneCL.GetZoneCL(id).Libelle)
        Assert.True(ZoneCL.ZoneCLExists(0))

        z.Libelle = "Renommée " & id
        Assert.True(z.SaveToDatabase())
        Assert.Equal("Renommée " & id, ZoneCL.Load(id).Libelle)
        ' After the save, GetZoneCL is also expected to return the new label.
        Assert.Equal("Renommée " & id, ZoneCL.GetZoneCL(id).Libelle)
    End Sub

    <Fact>
    Public Sub ZoneCL_RefuseLibelleVideEtSuppressionTantQueDesAgentsYSontRattaches()
        ' A zone without a label is refused, and the user message says that the label is required.
        Assert.False(New ZoneCL().SaveToDatabase())
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("Le libelle pour la zone est obligatoire"))

        Dim z As ZoneCL = NouvelleZone()
        Dim sect As Secteur = NouveauSecteur()
        ' Links the sector to the zone; deletion is refused while the link exists.
        Db.Exec("INSERT INTO ede.CL_AGTS_ZONES VALUES (@p0, @p1)", sect.NumeroSecteur, z.IdZoneCL)
        Assert.False(z.Delete())
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("La zone CL '" & z.IdZoneCL & " - "))
        Assert.NotNull(ZoneCL.GetZoneCL(z.IdZoneCL))

        Db.Exec("DELETE FROM ede.CL_AGTS_ZONES WHERE Secteur = @p0", sect.NumeroSecteur)
        ' Once the link is removed, deletion succeeds and the zone no longer exists.
        Assert.True(z.Delete())
        Assert.False(ZoneCL.ZoneCLExists(z.IdZoneCL))
    End Sub

    <Fact>
    Public Sub AgentZoneCL_RelieLesSecteursAuxZones()
        Dim z As ZoneCL = NouvelleZone()
        Dim sect As Secteur = NouveauSecteur()
        Dim sansZone As Secteur = NouveauSecteur()
        Db.Exec("INSERT INTO ede.CL_AGTS_ZONES VALUES (@p0, @p1)", sect.NumeroSecteur, z.IdZoneCL)
        ' Bilan rows in 2001 give both sectors something to read ZoneLibelle from; a sector
        ' without a zone shows "[Pas de zone]".
        Activite(sect, "TA", 2001, 1, 60, 1)
        Activite(sansZone, "TA", 2001, 1, 60, 1)

        Assert.Contains(AgentZoneCLCollection.Load(), Function(a) a.NumeroSecteur = sect.NumeroSecteur AndAlso a.IdZoneCL = z.IdZoneCL)
        Assert.Equal({sect.NumeroSecteur}, AgentZoneCLCollection.Load(z).Select(Function(a) a.NumeroSecteur))
        Assert.Equal(z.Libelle, AgentZoneCL.Load(sect.NumeroSecteur).Zone.Libelle)
        Assert.Null(AgentZoneCL.Load(sansZone.NumeroSecteur))

        Assert.Equal(z.Libelle, BilanActiviteCLCollection.Load(sect)(0).ZoneLibelle)
        Assert.Equal(z.Libelle, New BilanAnnuelActiviteCL(sect, New Annee(2001), False).ZoneLibelle)
        Assert.Equal("[Pas de zone]", BilanActiviteCLCollection.Load(sansZone)(0).ZoneLibelle)
    End Sub

    <Fact>
    Public Sub RefTpsTravailJour_CreeChargeParIdParDateEtListe()
        ' Years 2200 to 2899 are used so the period cannot overlap the real reference periods.
        Dim an As Integer = Random.Shared.Next(2200, 2900)
        Dim r As New RefTpsTravailJour With {.DateDebutValidite = New Date(an, 1, 1), .DateFinValidite = New Date(an, 12, 31),
                                             .TpsTravailJour = New Duree(0, 7, 30, 0), .Commentaire = "test"}
        Assert.True(r.SaveToDatabase())
        Dim id As Integer = r.IdTpsTravailJour
        _Nettoyage.Add(Sub() Db.Exec("DELETE FROM ref.CL_TPS_TRAVAIL_JOUR WHERE IdTpsTravailJour = @p0", id))

        Dim lu As RefTpsTravailJour = RefTpsTravailJour.Load(id)
        Assert.Equal(450.0, lu.TpsTravailJour.DureeTotaleSecondes / 60)
        Assert.Equal(New Date(an, 12, 31), lu.DateFinValidite)
        Assert.Equal(id, RefTpsTravailJour.Load(New Date(an, 6, 15)).IdTpsTravailJour)
        Assert.Null(RefTpsTravailJour.Load(New Date(an + 1, 1, 1)))
        Assert.Contains(RefTpsTravailJourCollection.Load(), Function(x) x.IdTpsTravailJour = id)

        ' Date.MinValue as the end date is stored as an open end: a date 50 years later still
        ' finds this period.
        lu.DateFinValidite = Date.MinValue
        lu.Commentaire = "sans fin"
        Assert.True(lu.SaveToDatabase())
        Assert.Equal(id, RefTpsTravailJour.Load(New Date(an + 50, 1, 1)).IdTpsTravailJour)
        Assert.Equal("sans fin", RefTpsTravailJour.Load(id).Commentaire)
    End Sub

    <Fact>
    Public Sub RefTpsTravailJour_RefuseChevauchementEtFinAvantDebut()
        Dim an As Integer = Random.Shared.Next(2200, 2900)
        Dim r As New RefTpsTravailJour With {.DateDebutValidite = New Date(an, 1, 1), .DateFinValidite = New Date(an, 12, 31), .TpsTravailJour = New Duree(0, 7, 0, 0)}
        Assert.True(r.SaveToDatabase())
        Dim id As Integer = r.IdTpsTravailJour
        ' Removes this row and any row up to 100 ids above it whose start year is at least an,
        ' which covers periods saved later in the test.
        _Nettoyage.Add(Sub() Db.Exec("DELETE FROM ref.CL_TPS_TRAVAIL_JOUR WHERE IdTpsTravailJour BETWEEN @p0 AND @p0 + 100 AND YEAR(DtDebutValidite) >= @p1", id, an))

        ' Starting on December 31, the last day of the saved period, overlaps it because both
        ' bounds are inclusive.
        Dim chevauche As New RefTpsTravailJour With {.DateDebutValidite = New Date(an, 12, 31), .TpsTravailJour = New Duree(0, 7, 0, 0)}
        Assert.False(chevauche.SaveToDatabase())
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("incompatible avec les autres périodes"))
        ' An end date before the start date is refused.
        Dim inverse As New RefTpsTravailJour With {.DateDebutValidite = New Date(an + 1, 6, 1), .DateFinValidite = New Date(an + 1, 5, 1), .TpsTravailJour = New Duree(0, 7, 0, 0)}
        Assert.False(inverse.SaveToDatabase())

        ' La période elle-même ne se chevauche pas ; la suivante, qui commence le lendemain, est acceptée.
        r.Commentaire = "modifié"
        ' On a re-save the overlap check leaves out the period's own row.
        Assert.True(r.SaveToDatabase())
        Dim suivante As New RefTpsTravailJour With {.DateDebutValidite = New Date(an + 1, 1, 1), .TpsTravailJour = New Duree(0, 7, 0, 0)}
        Assert.True(suivante.SaveToDatabase())
        ' After Delete, the date that the next period covered no longer finds any period.
        Assert.True(suivante.Delete())
        Assert.Null(RefTpsTravailJour.Load(New Date(an + 1, 1, 1)))
    End Sub

End Class
