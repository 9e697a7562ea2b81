Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Apps.GestIpg
Imports Lordaren.Authentication.Entities
Imports Lordaren.Data
Imports Lordaren.Elevage.Editions.Etats
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.GestionCheptel
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Extractions
Imports Lordaren.InterServices.Objets
Imports Microsoft.Extensions.DependencyInjection

' The README example: a caller of the library builds its service provider, points the data worker
' at the database loaded with db/zz-data.sql, and runs a few jobs on the herd FR 67000001.
Module Program

    Sub Main()
        Dim services As New ServiceCollection()
        services.AddSingleton(New GestIpgRuntimeSettings(New User("exemple")))
        services.AddSingleton(Of ITiersLoader, TiersLoader)()
        BaseEntity.Services = services.BuildServiceProvider()
        NewEdeDataWorker.ChaineConnexion = If(Environment.GetEnvironmentVariable("LORDAREN_EDE_CONNECTION"), NewEdeDataWorker.ChaineConnexion)

        ' A herd and its complements.
        Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel("FR", "67000001"))
        Console.WriteLine("Cheptel {0} : {1}, {2}", chept.FormattedNumeroTiers, chept.DenominationTiers, chept.Commune)
        For Each compl As ComplementCheptel In ComplementCheptelCollection.Load(chept)
            Console.WriteLine("  Complément {0} depuis le {1:d} : {2}", compl.LibelleTypeComplement, compl.DateDebutValidite, compl.Observations)
        Next

        ' Its headcount by category on 30/06/2025.
        Dim eff As New Effectif() With {.NumeroCheptel = chept.NumeroCheptel, .DateEffectif = New DateOnly(2025, 6, 30), .CodeModeExtraction = "EXEMPLE"}
        eff.Calculate()
        Console.WriteLine("Effectif au {0} : {1} bovins", eff.DateEffectif, eff.NombreBovins)
        For Each cat As EffectifDetailCategorie In eff.DecompteTout
            Console.WriteLine("  {0} : {1}", cat.CategorieNomCourt, cat.NombreBovins)
        Next

        ' Its cattle levy of campaign 2025.
        Dim typ As TypeCotisation = TypeCotisation.Load(New Annee(2025), "BO", "GDS67", Departement.BasRhin, "COTBO")
        For Each cot As Cotisation In New CotisationAnnuelleExtractor().ExtraireCotisations(typ, chept, False)
            For Each art As CotisationArticle In cot.Articles
                Console.WriteLine("  Article {0} : {1} x {2} = {3} HT", art.TarifArticle.Libelle, art.NombreElement, art.TarifArticle.PrixUnitaireHT, art.CvoTotal.HT)
            Next
        Next

        ' Its N98 tags in stock, printed to the default printer.
        Call New ListeStockN98(chept, "").Print()
        Console.WriteLine("Liste du stock de {0} boucles N98 imprimée.", chept.StockN98Disponible.Count)
    End Sub

End Module
