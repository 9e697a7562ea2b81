Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.DictionarySpecialized
Imports Lordaren.Elevage.Objets.Gds
Imports Lordaren.Elevage.Objets.GestionCheptel

''' <summary>Herd management (GestionCheptel), GDS ASDA periods and the reference dictionaries, on MariaDB.</summary>
Public Class CheptelTests

    ''' <summary>
    ''' Shared by all tests in the class; every use goes through SyncLock because System.Random is
    ''' not safe to call from several threads at once, and xUnit may run tests in parallel.
    ''' </summary>
    Private Shared ReadOnly _Hasard As New Random()

    ''' <summary>A herd of Finistère unique to the test.</summary>
    Private Shared Function NouveauCheptel() As Cheptel
        Dim numero As String
        SyncLock _Hasard
            ' The herd number is "29" followed by six zero-padded digits, so Next returning 4217
            ' gives "29004217"; every herd made here has an eight-character number starting with
            ' 29.
            numero = "29" & _Hasard.Next(0, 1000000).ToString("000000")
        End SyncLock
        ' The row is written with raw SQL, then read back through Cheptel.Load, so each test works
        ' on a herd object built the same way as the application's own.
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination) VALUES ('FR', @p0, 'EARL DU TEST')", numero)
        Return Cheptel.Load(New IdentifiantCheptel("FR", numero))
    End Function

    ''' <summary>The complement type FAIP of a new organisme.</summary>
    Private Shared Function NouveauType() As TypeComplementCheptel
        ' The organisme code is "K" plus the first four hex digits of a fresh GUID in upper case
        ' (for example "K3F9A"), so each call gets its own organisme and its FAIP type cannot
        ' collide with another test's.
        Dim org As String = "K" & Guid.NewGuid().ToString("N").Substring(0, 4).ToUpperInvariant()
        ' Both inserts go in one call, and the organisme row comes first so the type row that
        ' names it can refer to an existing organisme.
        Db.Exec("INSERT INTO dbo.ORGANISME VALUES (@p0, 'Test cheptel', 1); INSERT INTO ref.CHEP_TYPE_COMPLEMENT VALUES (@p0, 'FAIP', 'Faible effectif');", org)
        Return TypeComplementCheptel.Load("FAIP", org)
    End Function

    ''' <summary>
    ''' Converts whatever Db.Exec returns with CInt; it serves both for COUNT(*) queries and for the
    ''' LAST_INSERT_ID() that follows an INSERT.
    ''' </summary>
    Private Shared Function Compte(sql As String, ParamArray values As Object()) As Integer
        Return CInt(Db.Exec(sql, values))
    End Function

    <Fact>
    Public Sub AdhesionCfg_ChargeParIdLaDerniereLaListeEtLesActivesAUneDate()
        Dim chept As Cheptel = NouveauCheptel()
        Dim num As String = chept.NumeroCheptel.Numero
        ' The old membership fills every column and ends on 2010-12-31; its raw NumCFG "1234567"
        ' and Comptable "3" are checked below in their formatted forms.
        Dim idAncienne As Integer = Compte("INSERT INTO ede.CFG_ADHESION (Cheptel, NumCFG, Comptable, DtCloture, DtAdhesion, DtRadiation, ConventionOK) " &
                                           "VALUES (@p0, '1234567', '3', '31/12', '2001-02-03', '2010-12-31', 1); SELECT LAST_INSERT_ID();", num)
        ' The current membership sets only the herd and a 2015 start date, which is why its
        ' DateCloture comes back as Nothing.
        Dim idActuelle As Integer = Compte("INSERT INTO ede.CFG_ADHESION (Cheptel, DtAdhesion) VALUES (@p0, '2015-01-01'); SELECT LAST_INSERT_ID();", num)

        Dim ancienne As AdhesionCfg = AdhesionCfg.Load(idAncienne)
        Assert.Equal(chept.NumeroCheptel, ancienne.NumeroCheptel)
        ' NumCFG is expected to be padded to eight digits and grouped 2-3-3, so "1234567" becomes
        ' "01 234 567", and the accountant code "3" is padded to "03".
        Assert.Equal("01 234 567", ancienne.NumeroCfgFormatted)
        Assert.Equal("03", ancienne.ComptableFormatted)
        Assert.Equal("31/12", ancienne.DateCloture)
        Assert.Equal(#12/31/2010#, ancienne.DateRadiation)
        Assert.True(ancienne.ConventionOk)
        Assert.Null(AdhesionCfg.Load(idActuelle).DateCloture)

        ' Loading by herd is expected to return the latest membership (2015), not the 2001 one.
        Assert.Equal(idActuelle, AdhesionCfg.Load(chept).Id)
        Assert.Equal({idAncienne, idActuelle}, AdhesionCfgCollection.Load(chept).Select(Function(a) a.Id))
        ' On 2005-06-01 the old membership (2001-02-03 to 2010-12-31) is active; the one starting
        ' in 2015 is not yet active.
        Dim actives As List(Of Integer) = AdhesionCfgCollection.Load(#6/1/2005#).Select(Function(a) a.Id).ToList()
        Assert.Contains(idAncienne, actives)
        Assert.DoesNotContain(idActuelle, actives)
    End Sub

    <Fact>
    Public Sub ComplementCheptel_EnregistreChargeCompteListeModifieEtSupprime()
        Dim chept As Cheptel = NouveauCheptel()
        Dim typ As TypeComplementCheptel = NouveauType()
        ' DateFinValidite is left unset, so the complement is open-ended.
        Dim compl As New ComplementCheptel With {.Cheptel = chept, .TypeComplement = typ, .DateDebutValidite = #1/1/2020#, .Observations = "Note"}
        ' A successful save is expected to fill IdComplement with the key generated by the
        ' database.
        Assert.True(compl.SaveToDatabase())
        Dim id As Integer = compl.IdComplement
        Assert.True(id > 0)
        ' An open end date is stored as NULL.
        Assert.Equal(1, Compte("SELECT COUNT(*) FROM ede.CHEP_COMPLEMENTS WHERE IdComplement = @p0 AND DtFinValidite IS NULL", id))

        Dim lu As ComplementCheptel = ComplementCheptel.Load(id)
        Assert.Equal(chept.NumeroCheptel, lu.NumeroCheptel)
        Assert.Equal(typ.CodeOrganisme, lu.CodeOrganisme)
        Assert.Equal("Faible effectif", lu.LibelleTypeComplement)
        Assert.Equal("Note", lu.Observations)
        Assert.True(lu.EstActif)
        ' The lookup by herd, type and date finds the complement on 2024-06-01 because it started
        ' on 2020-01-01 and has no end.
        Assert.Equal(id, ComplementCheptel.Load(chept, typ, #6/1/2024#).IdComplement)
        ' The count comes back as an Int32 (GetCount casts it with DirectCast).
        Assert.Equal(1, typ.GetComplementCount(chept, New DateOnly(2024, 6, 1)))
        Assert.True(typ.IsComplementActif(chept, New DateOnly(2024, 6, 1)))
        ' On 2019-12-31, the day before DateDebutValidite, the complement is not yet active.
        Assert.False(ComplementCheptel.IsActif(chept, typ, New DateOnly(2019, 12, 31)))
        Assert.Equal(id, Assert.Single(ComplementCheptelCollection.Load(chept)).IdComplement)
        Assert.Equal(id, Assert.Single(ComplementCheptelCollection.Load(typ, New DateOnly(2024, 6, 1))).IdComplement)
        ' Load(True) lists the active complements, so the open-ended one must appear in it.
        Assert.Contains(ComplementCheptelCollection.Load(True), Function(c) c.IdComplement = id)

        ' Once it is closed on 2024-12-31, EstActif is expected to be false, and 2025-01-01 falls
        ' outside the period.
        lu.DateFinValidite = #12/31/2024#
        Assert.True(lu.SaveToDatabase())
        Assert.False(ComplementCheptel.Load(id).EstActif)
        Assert.False(ComplementCheptel.IsActif(chept, typ, New DateOnly(2025, 1, 1)))
        Assert.DoesNotContain(ComplementCheptelCollection.Load(True), Function(c) c.IdComplement = id)

        ' After Delete, loading by id returns Nothing instead of raising an error.
        Assert.True(lu.Delete())
        Assert.Null(ComplementCheptel.Load(id))
    End Sub

    <Fact>
    Public Sub TypeComplement_ListesDictionnaireEtCodeDejaUtiliseRefuse()
        Dim typ As TypeComplementCheptel = NouveauType()
        ' A second type for the same organisme, so the organisme's list has two entries to order.
        Db.Exec("INSERT INTO ref.CHEP_TYPE_COMPLEMENT VALUES (@p0, 'VXBOU', 'Veaux de boucherie')", typ.CodeOrganisme)

        ' The organisme's types are expected in code order, FAIP before VXBOU.
        Assert.Equal({"FAIP", "VXBOU"}, TypeComplementCheptelCollection.LoadOrganisme(typ.Organisme).Select(Function(t) t.IdTypeComplement))
        Assert.Equal("Veaux de boucherie", TypeComplementCheptelDictionary.Load(typ.Organisme)("VXBOU").LibelleTypeComplement)
        Assert.Contains(TypeComplementCheptelCollection.Load(), Function(t) t.CodeOrganisme = typ.CodeOrganisme AndAlso t.IdTypeComplement = "FAIP")

        ' Same organisme and code as the existing FAIP, with a different label.
        Dim doublon As New TypeComplementCheptel With {.Organisme = typ.Organisme, .IdTypeComplement = "FAIP", .LibelleTypeComplement = "Autre"}
        ' The duplicate is refused; the object stays NewNotPersistent, and the stored label is
        ' still the original one.
        Assert.False(doublon.SaveToDatabase())
        Assert.Equal(DataState.NewNotPersistent, doublon.DataState)
        Assert.Equal("Faible effectif", TypeComplementCheptel.Load("FAIP", typ.CodeOrganisme).LibelleTypeComplement)
    End Sub

    <Fact>
    Public Sub CheptelAsda_EnregistreChargeCouleursListesEtFin()
        Dim chept As Cheptel = NouveauCheptel()
        ' Green is set and then cleared before saving, so only yellow remains; it is stored as
        ' TypeAsda 'J', and green would be 'V' (see the queries at 126-127).
        Dim asda As New CheptelAsda With {.NumeroCheptel = chept.NumeroCheptel, .DateDebut = New DateOnly(2022, 1, 1), .AsdaVerte = True, .AsdaJaune = True}
        asda.AsdaVerte = False
        Assert.True(asda.SaveToDatabase())
        Dim id As Integer = asda.IdGdsCheptelAsda
        Assert.Equal(1, Compte("SELECT COUNT(*) FROM ede.GDS_CHEPTEL_ASDA WHERE IdGdsCheptelAsda = @p0 AND DtFin IS NULL AND TypeAsda = 'J'", id))

        Dim lu As CheptelAsda = CheptelAsda.Load(id)
        ' The Cheptel property is resolved from NumeroCheptel.
        Assert.Equal(chept.NumeroCheptel, lu.Cheptel.NumeroCheptel)
        Assert.True(lu.AsdaJaune)
        Assert.False(lu.AsdaVerte)
        Assert.False(lu.AsdaRouge)
        Assert.True(lu.EstActif)
        Assert.Equal(id, CheptelAsda.Load(chept, New DateOnly(2023, 1, 1)).IdGdsCheptelAsda)
        ' On the day before DateDebut no ASDA period is found, so the start date is the first day
        ' covered.
        Assert.Null(CheptelAsda.Load(chept, New DateOnly(2021, 12, 31)))
        Assert.Equal(id, Assert.Single(CheptelAsdaCollection.Load(chept)).IdGdsCheptelAsda)
        Assert.Contains(CheptelAsdaCollection.Load("J", New DateOnly(2023, 1, 1)), Function(a) a.IdGdsCheptelAsda = id)
        Assert.DoesNotContain(CheptelAsdaCollection.Load("V", New DateOnly(2023, 1, 1)), Function(a) a.IdGdsCheptelAsda = id)
        Assert.Contains(CheptelAsdaCollection.Load(True), Function(a) a.IdGdsCheptelAsda = id)

        ' Closing the period on 2023-12-31 makes the 2024-01-01 lookup return Nothing; red is also
        ' turned on and must survive the reload.
        lu.DateFin = New DateOnly(2023, 12, 31)
        lu.AsdaRouge = True
        Assert.True(lu.SaveToDatabase())
        Assert.Null(CheptelAsda.Load(chept, New DateOnly(2024, 1, 1)))
        Assert.True(CheptelAsda.Load(id).AsdaRouge)
        Assert.DoesNotContain(CheptelAsdaCollection.Load(True), Function(a) a.IdGdsCheptelAsda = id)

        Dim autre As Cheptel = NouveauCheptel()
        ' Changing NumeroCheptel alone, without saving, is expected to change the herd returned by
        ' Cheptel.
        lu.NumeroCheptel = autre.NumeroCheptel
        Assert.Equal(autre.NumeroCheptel, lu.Cheptel.NumeroCheptel)

        Assert.True(lu.Delete())
        Assert.Null(CheptelAsda.Load(id))
    End Sub

    <Fact>
    Public Sub Chevauchement_RefuseUnePeriodeQuiRecouvreUneAutreDuMemeCheptel()
        Dim chept As Cheptel = NouveauCheptel()
        Dim typ As TypeComplementCheptel = NouveauType()
        ' Seeds a closed 2020 complement and a green 2020 ASDA period with raw SQL, so the seeding
        ' does not go through the overlap check under test.
        Db.Exec("INSERT INTO ede.CHEP_COMPLEMENTS (Cheptel, CdOrganisme, CdTypeComplement, DtDebutValidite, DtFinValidite) VALUES (@p0, @p1, 'FAIP', '2020-01-01', '2020-12-31')",
                chept.NumeroCheptel.Numero, typ.CodeOrganisme)
        Db.Exec("INSERT INTO ede.GDS_CHEPTEL_ASDA (Cheptel, DtDebut, DtFin, TypeAsda) VALUES (@p0, '2020-01-01', '2020-12-31', 'V')", chept.NumeroCheptel.Numero)

        ' Open periods starting on the last day of the closed ones overlap them.
        Dim compl As New ComplementCheptel With {.Cheptel = chept, .TypeComplement = typ, .DateDebutValidite = #12/31/2020#}
        ' The check counts both bounds as inclusive: 2020-12-31 is both the last day of the
        ' existing period and the first day of the new one, so it overlaps and SaveToDatabase
        ' refuses.
        Assert.True(ComplementCheptel.EstChevauchement(compl))
        Assert.False(compl.SaveToDatabase())
        Dim asda As New CheptelAsda With {.NumeroCheptel = chept.NumeroCheptel, .DateDebut = New DateOnly(2020, 12, 31)}
        Assert.True(CheptelAsda.EstChevauchement(asda))
        Assert.False(asda.SaveToDatabase())

        ' The day after, they are accepted; then a period before them, left open, overlaps them all.
        compl.DateDebutValidite = #1/1/2021#
        Assert.True(compl.SaveToDatabase())
        asda.DateDebut = New DateOnly(2021, 1, 1)
        Assert.True(asda.SaveToDatabase())
        ' A period opened on 2019-01-01 and left open covers both the 2020 and 2021 periods. The
        ' one closed on 2019-12-31 ends before 2020-01-01, so it does not overlap.
        Assert.True(ComplementCheptel.EstChevauchement(New ComplementCheptel With {.Cheptel = chept, .TypeComplement = typ, .DateDebutValidite = #1/1/2019#}))
        Assert.False(ComplementCheptel.EstChevauchement(New ComplementCheptel With {.Cheptel = chept, .TypeComplement = typ, .DateDebutValidite = #1/1/2019#, .DateFinValidite = #12/31/2019#}))
        Assert.True(CheptelAsda.EstChevauchement(New CheptelAsda With {.NumeroCheptel = chept.NumeroCheptel, .DateDebut = New DateOnly(2019, 1, 1)}))

        ' A saved period does not overlap itself.
        compl.Observations = "Modifié"
        ' compl is now stored, so the overlap check on a re-save has to leave its own row out, or
        ' this save would fail.
        Assert.True(compl.SaveToDatabase())
    End Sub

    <Fact>
    Public Sub DictionnairesEdeDivers_ChargentLeurCodeEtSeRelisent()
        ' Ten random hex characters make the codes unique to this run.
        Dim val1 As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim val2 As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The same ref.EDE_DIVERS table holds both dictionaries, told apart by the category MATCES
        ' or OCBCTY.
        Db.Exec("INSERT INTO ref.EDE_DIVERS VALUES ('MATCES', @p0, 'Contrôle'), ('OCBCTY', @p1, 'Bon')", val1, val2)

        Dim controles As ControleMatCessationDictionary = ControleMatCessationDictionary.NewInstance()
        Dim bons As TypeBonCommandeOCDictionary = TypeBonCommandeOCDictionary.NewInstance()
        ' NewInstance is expected to return the same instance on each call.
        Assert.Same(controles, ControleMatCessationDictionary.NewInstance())
        Assert.True(controles.ContainsKey(val1))
        ' val2 exists only under OCBCTY, so the MATCES dictionary must not contain it.
        Assert.False(controles.ContainsKey(val2))

        ' The parameters are swapped here: val2 is added under MATCES and val1 under OCBCTY. After
        ' the reloads, both new rows are visible, and val2 under OCBCTY keeps its first label
        ' "Bon".
        Db.Exec("INSERT INTO ref.EDE_DIVERS VALUES ('MATCES', @p1, 'Contrôle 2'), ('OCBCTY', @p0, 'Bon 2')", val1, val2)
        controles.ReloadFromDatabase()
        bons.ReloadFromDatabase()
        Assert.Equal("Contrôle 2", controles(val2).LibRef)
        Assert.Equal("Bon 2", bons(val1).LibRef)
        Assert.Equal("Bon", bons(val2).LibRef)
    End Sub

End Class
