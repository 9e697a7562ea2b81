Imports System.Diagnostics
Imports System.IO
Imports Lordaren.Elevage.Editions.Etats
Imports Lordaren.Elevage.Objets.Arsoe

''' <summary>Printed lists (to the CUPS queue PDF, which writes each job as a PDF file) and Word documents.</summary>
<Collection("Impressions")>
Public Class PrintTests

    Private Shared ReadOnly _Hasard As New Random()

    ''' <summary>A herd number of the given department unique to the test.</summary>
    Friend Shared Function NouveauNumero(dept As String) As String
        SyncLock _Hasard
            Return dept & _Hasard.Next(0, 1000000).ToString("000000")
        End SyncLock
    End Function

    Friend Shared Function InsererCheptel(dept As String, Optional nbBovins As Integer = 0) As Cheptel
        Dim numero As String = NouveauNumero(dept)
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, DenominationCourte, Destinataire1, AdresseVoie, CodePostal, Commune, NbBovinsPresents) " &
                "VALUES ('FR', @p0, 'EARL DES TESTS', 'TESTS', 'EARL DES TESTS', '3 rue du Pré', '68000', 'COLMAR', @p1)", numero, nbBovins)
        Return Cheptel.Load(New IdentifiantCheptel("FR", numero))
    End Function

    ''' <summary>N98 tags available for the herd, delivered on the given date, numbered from the herd's number.</summary>
    Friend Shared Sub InsererStockN98(chept As Cheptel, nombre As Integer, livraison As Date)
        For i As Integer = 1 To nombre
            Db.Exec("INSERT INTO ede.BOUC_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, TypeBoucle, DtAttribution, Disponible) VALUES ('FR', @p0, 'FR', @p1, '4', @p2, 1)",
                    chept.NumeroCheptel.Numero, chept.NumeroCheptel.Numero & i.ToString("0000"), livraison)
        Next
    End Sub

    ''' <summary>Runs the print and gives the text of each page of the PDF file that the queue wrote.</summary>
    Friend Shared Function PagesImprimees(impression As Action) As List(Of String)
        Dim dossier As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim avant As New HashSet(Of String)(If(Directory.Exists(dossier), Directory.GetFiles(dossier), Array.Empty(Of String)()))
        impression()
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Dim fichier As String = Nothing
        While fichier Is Nothing AndAlso chrono.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(300)
            If Directory.Exists(dossier) Then fichier = Directory.GetFiles(dossier, "*.pdf").FirstOrDefault(Function(f) Not avant.Contains(f))
        End While
        Assert.NotNull(fichier)
        Dim texte As String = Nothing
        While chrono.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(300)
            texte = Outil("pdftotext", "-layout """ & fichier & """ -")
            If texte IsNot Nothing Then Exit While
        End While
        Return texte.Split(ChrW(12)).Where(Function(p) p.Trim().Length > 0).ToList()
    End Function

    Private Shared Function Outil(nom As String, args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(nom, args) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim sortie As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, sortie, Nothing)
        End Using
    End Function

    <Fact>
    Public Sub ListeStockN98_Imprime_UnePageParTrancheDe56Boucles()
        Dim chept As Cheptel = InsererCheptel("68", 12)
        InsererStockN98(chept, 57, New Date(2002, 5, 1))

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New ListeStockN98(chept, "").Print())

        Assert.Equal(2, pages.Count)
        Assert.Contains("STOCK DE BOUCLES DISPONIBLES - Vérification", pages(0))
        Assert.Contains("Page 1 sur 2", pages(0))
        Assert.Contains("Avant avril 2003", pages(0))
        Assert.Contains("Page 2 sur 2", pages(1))
        Assert.Contains("DOCUMENT A RETOURNER AU G.D.S 68", pages(1))
    End Sub

    <Fact>
    Public Sub ListeStockN98_56BouclesRecentes_UnePageSansAvertissement()
        Dim chept As Cheptel = InsererCheptel("67", 30)
        InsererStockN98(chept, 56, Date.Today.AddMonths(-3))

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New ListeStockN98(chept, "").Print())

        Assert.Single(pages)
        Assert.Contains("Page 1 sur 1", pages(0))
        Assert.DoesNotContain("Attention", pages(0))
        Assert.Contains("L'ELEVAGE SI UNE DES CASES EST COCHEE", pages(0))
    End Sub

    <Fact>
    Public Sub ListeDeuxiemeRepereOvinCaprin_DeuxMisesEnPage_PaginationEtListeVide()
        Dim chept As Cheptel = InsererCheptel("68")
        Db.Exec("INSERT INTO ede.CHEPTEL_INDICATIF_OC VALUES ('FR', @p0, '068123', '2010-01-01', NULL)", chept.NumeroCheptel.Numero)
        Dim reperes As New BoucleOvinCaprinCollection()
        For i As Integer = 1 To 185
            reperes.Add(New BoucleOvinCaprin(chept, "068123", i))
        Next

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New ListeDeuxiemeRepereOvinCaprin(reperes, "", TypeListeBoucleOvinCaprin.NumComplet).Print())
        Assert.Single(pages)
        Assert.Contains("Liste des 2", pages(0))
        Assert.Contains("repères à commander", pages(0))
        Assert.Contains("FR 068123 00185", pages(0))
        Assert.Contains(chept.FormattedNumeroTiers & " [IM : 068123]", pages(0))
        Assert.Contains("Page 1 sur 1", pages(0))

        reperes.Add(New BoucleOvinCaprin(chept, "068123", 186))
        pages = PagesImprimees(Sub() Call New ListeDeuxiemeRepereOvinCaprin(reperes, "", TypeListeBoucleOvinCaprin.NumOrdre).Print())
        Assert.Single(pages)
        Assert.Contains("00186", pages(0))
        Assert.DoesNotContain("FR 068123", pages(0))

        UserMessage.Messages.Clear()
        Call New ListeDeuxiemeRepereOvinCaprin(New BoucleOvinCaprinCollection(), "", TypeListeBoucleOvinCaprin.NumComplet).Print()
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("aucun élément"))
    End Sub

End Class
