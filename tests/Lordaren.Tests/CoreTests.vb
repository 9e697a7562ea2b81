Imports Lordaren.Elevage.Objets.GestionCheptel
Imports Lordaren.InterServices.Objets

''' <summary>The life of an entity and of a collection through the core framework, on a real entity of src.</summary>
Public Class CoreTests

    ''' <summary>A new organisme of its own for each test.</summary>
    Private Shared Function NouvelOrganisme() As Organisme
        ' The organisme code is "C" followed by four upper-case hex characters from a new GUID,
        ' giving a five-character code. Every row a test adds hangs off this code, so tests that
        ' run together or are repeated do not meet each other's rows.
        Dim org As String = "C" & Guid.NewGuid().ToString("N").Substring(0, 4).ToUpperInvariant()
        Db.Exec("INSERT INTO dbo.ORGANISME VALUES (@p0, 'Test core', 0)", org)
        Return Organisme.Load(org)
    End Function

    <Fact>
    Public Sub Entite_InsereChargeModifieRefuseSuppressionSiUtiliseeEtSupprime()
        ' A type built in memory and saved goes to Persistent once SaveToDatabase returns True.
        ' The same organisme instance is then used as the key for every Load below.
        Dim orga As Organisme = NouvelOrganisme()
        Dim typ As New TypeComplementCheptel With {.Organisme = orga, .IdTypeComplement = "VIE", .LibelleTypeComplement = "Avant"}
        Assert.True(typ.SaveToDatabase())
        Assert.Equal(DataState.Persistent, typ.DataState)

        Dim lu As TypeComplementCheptel = TypeComplementCheptel.Load("VIE", orga.IdOrganisme)
        Assert.Equal("Avant", lu.LibelleTypeComplement)
        Assert.Equal(DataState.Persistent, lu.DataState)
        ' Setting a property on a loaded entity moves it from Persistent to Modified. That state
        ' is what makes the next SaveToDatabase write the change, as the reload on the following
        ' lines shows.
        lu.LibelleTypeComplement = "Après"
        Assert.Equal(DataState.Modified, lu.DataState)
        Assert.True(lu.SaveToDatabase())
        Assert.Equal("Après", TypeComplementCheptel.Load("VIE", orga.IdOrganisme).LibelleTypeComplement)

        ' This complement row refers to type 'VIE' of this organisme, which puts the type in use.
        ' ExecuteScalar returns the LAST_INSERT_ID, so the row can be removed further down.
        Dim idCompl As Object = Db.Exec("INSERT INTO ede.CHEP_COMPLEMENTS (Cheptel, CdOrganisme, CdTypeComplement, DtDebutValidite) VALUES ('00000000', @p0, 'VIE', '2024-01-01'); SELECT LAST_INSERT_ID();", orga.IdOrganisme)
        ' Delete returns False while the type is referenced, and the row can still be loaded.
        Assert.False(lu.Delete())
        Assert.NotNull(TypeComplementCheptel.Load("VIE", orga.IdOrganisme))

        ' With the referencing row gone, the same instance deletes, ends in Deleted, and Load
        ' returns Nothing.
        Db.Exec("DELETE FROM ede.CHEP_COMPLEMENTS WHERE IdComplement = @p0", idCompl)
        Assert.True(lu.Delete())
        Assert.Equal(DataState.Deleted, lu.DataState)
        Assert.Null(TypeComplementCheptel.Load("VIE", orga.IdOrganisme))
    End Sub

    <Fact>
    Public Sub Copie_RendUneAutreInstanceAvecLesMemesDonneesEtLeMemeEtat()
        Dim orga As Organisme = NouvelOrganisme()
        ' The row is written straight to the table, so Copy is checked on an entity that came from
        ' Load rather than from SaveToDatabase.
        Db.Exec("INSERT INTO ref.CHEP_TYPE_COMPLEMENT VALUES (@p0, 'COPIE', 'Libellé copié')", orga.IdOrganisme)
        Dim lu As TypeComplementCheptel = TypeComplementCheptel.Load("COPIE", orga.IdOrganisme)

        Dim copie As TypeComplementCheptel = lu.Copy()

        Assert.NotSame(lu, copie)
        Assert.Equal("COPIE", copie.IdTypeComplement)
        Assert.Equal("Libellé copié", copie.LibelleTypeComplement)
        Assert.Equal(orga.IdOrganisme, copie.CodeOrganisme)
        Assert.Equal(DataState.Persistent, copie.DataState)
        Assert.Equal(lu.Regles, copie.Regles)
    End Sub

End Class
