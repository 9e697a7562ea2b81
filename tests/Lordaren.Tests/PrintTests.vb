Imports System.Diagnostics
Imports System.IO
Imports Lordaren.Elevage.Editions.Etats
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Editions.Etats
Imports Lordaren.Facturation.Objets

''' <summary>Printed lists (to the CUPS queue PDF, which writes each job as a PDF file) and Word documents.</summary>
<Collection("Impressions")>
Public Class PrintTests

    ''' <summary>
    ''' Shared by every call of NouveauNumero and locked there, because Random is not safe to call
    ''' from several threads at once.
    ''' </summary>
    Private Shared ReadOnly _Hasard As New Random()

    ''' <summary>A herd number of the given department unique to the test.</summary>
    Friend Shared Function NouveauNumero(dept As String) As String
        SyncLock _Hasard
            ' Next(0, 1000000) gives 0 to 999999, padded to six digits, so department "68" and a
            ' draw of 4217 give "68004217".
            Return dept & _Hasard.Next(0, 1000000).ToString("000000")
        End SyncLock
    End Function

    Friend Shared Function InsererCheptel(dept As String, Optional nbBovins As Integer = 0) As Cheptel
        Dim numero As String = NouveauNumero(dept)
        ' nbBovins fills the present-cattle count. Every other column is fixed text, so the herds
        ' that tests create differ only by number and count.
        Db.Exec("INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, DenominationCourte, Destinataire1, AdresseVoie, CodePostal, Commune, NbBovinsPresents) " &
                "VALUES ('FR', @p0, 'EARL DES TESTS', 'TESTS', 'EARL DES TESTS', '3 rue du Pré', '68000', 'COLMAR', @p1)", numero, nbBovins)
        ' The herd is read back through its own class, so the test works with what Load builds
        ' from the row rather than with the inserted values.
        Return Cheptel.Load(New IdentifiantCheptel("FR", numero))
    End Function

    ''' <summary>N98 tags available for the herd, delivered on the given date, numbered from the herd's number.</summary>
    Friend Shared Sub InsererStockN98(chept As Cheptel, nombre As Integer, livraison As Date)
        ' Each tag number is the herd number followed by a four-digit index. Herd "68004217" with
        ' i = 2 gives "680042170002", which is the suffix that the DocListeVerifN98FromFacture
        ' test looks for.
        For i As Integer = 1 To nombre
            ' Disponible = 1 marks the tag as available. DtAttribution carries the delivery date
            ' that the list tests look for in the output.
            Db.Exec("INSERT INTO ede.BOUC_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, TypeBoucle, DtAttribution, Disponible) VALUES ('FR', @p0, 'FR', @p1, '4', @p2, 1)",
                    chept.NumeroCheptel.Numero, chept.NumeroCheptel.Numero & i.ToString("0000"), livraison)
        Next
    End Sub

    ''' <summary>Runs the print and gives the text of each page of the PDF file that the queue wrote.</summary>
    Friend Shared Function PagesImprimees(impression As Action) As List(Of String)
        ' Chains FichierImprime, which waits for the queue's output, with Pages, which extracts
        ' its text.
        Return Pages(FichierImprime(impression))
    End Function

    ''' <summary>The text of each page of the PDF file.</summary>
    Private Shared Function Pages(fichier As String) As List(Of String)
        ' "-layout" keeps columns roughly where they sit on the page. "-" sends the text to
        ' standard output, which Outil returns.
        Dim texte As String = Outil("pdftotext", "-layout """ & fichier & """ -")
        ' pdftotext ends each page with a form feed (character 12), so splitting on it gives one
        ' piece per page. The blank piece after the last form feed is dropped by the filter.
        Return texte.Split(ChrW(12)).Where(Function(p) p.Trim().Length > 0).ToList()
    End Function

    ''' <summary>Runs the print and gives the PDF file that the queue wrote.</summary>
    Private Shared Function FichierImprime(impression As Action) As String
        Dim dossier As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Takes a snapshot of the files already present, so that the poll below only accepts a
        ' file this print created. A missing folder gives an empty snapshot.
        Dim avant As New HashSet(Of String)(If(Directory.Exists(dossier), Directory.GetFiles(dossier), Array.Empty(Of String)()))
        impression()
        ' One stopwatch bounds both waits below, so the whole method gives up after about 60
        ' seconds in total.
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Dim fichier As String = Nothing
        ' Polls every 300 ms for the first PDF that is not in the snapshot. The folder is
        ' rechecked each time because it may only appear after the job.
        While fichier Is Nothing AndAlso chrono.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(300)
            If Directory.Exists(dossier) Then fichier = Directory.GetFiles(dossier, "*.pdf").FirstOrDefault(Function(f) Not avant.Contains(f))
        End While
        ' Fails the test when no new file showed up within the time limit.
        Assert.NotNull(fichier)
        ' The file is complete when the queue has no job left and its size no longer changes.
        Dim taille As Long = -1
        ' taille starts at -1, which no real length equals, so the loop samples at least once. It
        ' ends when lpstat -o lists no pending job and two samples 300 ms apart give the same
        ' size, or when the shared 60 seconds run out.
        While chrono.Elapsed.TotalSeconds < 60 AndAlso (Outil("lpstat", "-o") <> "" OrElse New FileInfo(fichier).Length <> taille)
            taille = New FileInfo(fichier).Length
            Threading.Thread.Sleep(300)
        End While
        Return fichier
    End Function

    ''' <summary>The words of one page of the PDF file, each with its box (xMin, yMin, xMax, yMax), in drawing order.</summary>
    Private Shared Function Mots(fichier As String, page As Integer) As List(Of (Mot As String, Boite As Double()))
        ' pdftotext -bbox writes XHTML with one "<page " element per page. Splitting on it leaves
        ' the document header at index 0, so page 0 is piece 1, hence page + 1.
        Dim pages As String() = Outil("pdftotext", "-bbox """ & fichier & """ -").Split("<page ")
        ' Groups 1 to 4 are the box coordinates, parsed with the invariant culture so the decimal
        ' point reads the same under any locale. Group 5 is the word, HTML-decoded because the
        ' output escapes characters such as & and <.
        Return Text.RegularExpressions.Regex.Matches(pages(page + 1), "<word xMin=""([\d.]+)"" yMin=""([\d.]+)"" xMax=""([\d.]+)"" yMax=""([\d.]+)"">([^<]*)</word>").
            Select(Function(m) (Net.WebUtility.HtmlDecode(m.Groups(5).Value), Enumerable.Range(1, 4).Select(Function(i) Double.Parse(m.Groups(i).Value, Globalization.CultureInfo.InvariantCulture)).ToArray())).ToList()
    End Function

    Private Shared Function Outil(nom As String, args As String) As String
        ' Standard output is read to its end before WaitForExit, so a large output cannot leave
        ' the tool blocked on a full pipe while the test waits for it to exit.
        Using p As Process = Process.Start(New ProcessStartInfo(nom, args) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim sortie As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A non-zero exit code yields Nothing. VB compares Nothing equal to "", so for lpstat
            ' this counts as an empty queue in FichierImprime.
            Return If(p.ExitCode = 0, sortie, Nothing)
        End Using
    End Function

    <Fact>
    Public Sub ListeStockN98_Imprime_UnePageParTrancheDe56Boucles()
        ' In the next test 56 tags give one page, so 57 must spill onto a second page.
        Dim chept As Cheptel = InsererCheptel("68", 12)
        InsererStockN98(chept, 57, New Date(2002, 5, 1))

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New ListeStockN98(chept, "").Print())

        Assert.Equal(2, pages.Count)
        Assert.Contains("STOCK DE BOUCLES DISPONIBLES - Vérification", pages(0))
        Assert.Contains("Page 1 sur 2", pages(0))
        Assert.Contains("Avant avril 2003", pages(0))
        Assert.Contains("Page 2 sur 2", pages(1))
        ' The return note carries the department given to InsererCheptel and is expected on the
        ' last page.
        Assert.Contains("DOCUMENT A RETOURNER AU G.D.S 68", pages(1))
    End Sub

    <Fact>
    Public Sub ListeStockN98_56BouclesRecentes_UnePageSansAvertissement()
        ' Exactly 56 recent tags must give one page and no "Attention" text.
        Dim chept As Cheptel = InsererCheptel("67", 30)
        ' Three months before today keeps the delivery recent whenever the test runs.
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
        ' Gives the herd the indicator that the marks below carry and that the list prints after
        ' "IM :".
        Db.Exec("INSERT INTO ede.CHEPTEL_INDICATIF_OC VALUES ('FR', @p0, '068123', '2010-01-01', NULL)", chept.NumeroCheptel.Numero)
        Dim reperes As New BoucleOvinCaprinCollection()
        ' 185 marks numbered 1 to 185 must still fit on one page in the full-number layout, ending
        ' with "FR 068123 00185".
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

        ' A 186th mark under the order-number layout still gives one page, showing "00186" but no
        ' full number.
        reperes.Add(New BoucleOvinCaprin(chept, "068123", 186))
        pages = PagesImprimees(Sub() Call New ListeDeuxiemeRepereOvinCaprin(reperes, "", TypeListeBoucleOvinCaprin.NumOrdre).Print())
        Assert.Single(pages)
        Assert.Contains("00186", pages(0))
        Assert.DoesNotContain("FR 068123", pages(0))

        ' Messages is shared, so it is cleared first and the assertion sees only what the empty
        ' print posted.
        UserMessage.Messages.Clear()
        Call New ListeDeuxiemeRepereOvinCaprin(New BoucleOvinCaprinCollection(), "", TypeListeBoucleOvinCaprin.NumComplet).Print()
        Assert.Contains(UserMessage.Messages, Function(m) m.Contains("aucun élément"))
    End Sub

    <Fact>
    Public Sub ListeCotisation_Imprime_LesFacturesEtLeBilanEnDernierePage()
        Dim typCot As TypeCotisation = ExportTests.InsererTypeCotisation("BO")
        Dim chept As Cheptel = InsererCheptel("68")
        For i As Integer = 1 To 20
            ' 20 invoices of 100 each. The first 15 have status "P" and the last 5 have "I". They
            ' are numbered 1 to 20, so "0020" shows the last one.
            ExportTests.InsererFacture(typCot, chept, i, 100D, If(i <= 15, "P", "I"))
        Next

        ' FichierImprime is called directly instead of PagesImprimees, because the word boxes
        ' below need the file itself.
        Dim fichier As String = FichierImprime(Sub() Call New ListeCotisation(typCot, FactureCollection.Load(typCot), "", 1).Print())
        Dim pages As List(Of String) = PrintTests.Pages(fichier)

        Assert.Equal(2, pages.Count)
        Assert.Contains("Cotisation des tests", pages(0))
        Assert.Contains("0020", pages(0))
        Assert.Contains("Page 1 sur 2", pages(0))
        Assert.DoesNotContain("TOTAL", pages(0))
        Assert.Contains("TOTAL", pages(1))
        Assert.Contains("Page 2 sur 2", pages(1))

        ' The status stays left of the "Paye par" column's line, 50 units left of that cell's centre
        ' and 75 units from the title number's centre.
        Dim entete As List(Of (Mot As String, Boite As Double())) = Mots(fichier, 0)
        ' x(word, i) gives coordinate i (0 = xMin, 2 = xMax) of the word's last occurrence on the
        ' page. The last one is taken because a header word can also occur earlier on the page.
        Dim x As Func(Of String, Integer, Double) = Function(mot, i) entete.Last(Function(m) m.Mot = mot).Boite(i)
        ' The "Paye par" cell's centre lies halfway between the left edge of "Paye" and the right
        ' edge of "par".
        Dim centrePaye As Double = (x("Paye", 0) + x("par", 2)) / 2
        ' The distance between the two header centres stands for 75 units, so 50 units equal that
        ' distance times 50/75. For example, centres at 400 and 550 are 150 apart, which scales to
        ' 100, so the line sits at 300.
        Dim ligne As Double = centrePaye - ((x("N°", 0) + x("Titre", 2)) / 2 - centrePaye) * 50 / 75
        Assert.True(x("Statut", 2) < ligne)
        Assert.True(x("Impayée", 2) < ligne)
        ' The recap's three rows follow each other at one row's height.
        Dim recap As List(Of (Mot As String, Boite As Double())) = Mots(fichier, 1)
        ' y(word) gives the top (yMin) of the word's last occurrence on the second page.
        Dim y As Func(Of String, Double) = Function(mot) recap.Last(Function(m) m.Mot = mot).Boite(1)
        ' The gap from Payé to Impayé must equal the gap from Impayé to Total, compared to one
        ' decimal place.
        Assert.Equal(y("Impayé") - y("Payé"), y("Total") - y("Impayé"), 1)
    End Sub

    <Fact>
    Public Sub ListeCotisationCompta_Imprime_LEnteteDeVersion()
        Dim typCot As TypeCotisation = ExportTests.InsererTypeCotisation("BO")
        Dim chept As Cheptel = InsererCheptel("68")
        ExportTests.InsererFacture(typCot, chept, 1, 100D, "P")
        ' Two saved versions for the type, so the print can name version 2 and the version it
        ' replaces.
        Db.Exec("INSERT INTO ede.COT_VERSION_LISTE_COMPTA VALUES (@p0, 1, '2025-04-02 10:30:00'), (@p0, 2, '2025-05-01 09:00:00')", typCot.IdTypeCotisation)

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New ListeCotisationCompta(typCot, FactureCollection.Load(typCot), "",
                                                                                             VersionListeCompta.Load(typCot, 1), VersionListeCompta.Load(typCot, 2)).Print())

        Assert.Single(pages)
        Assert.Contains("Version n°2", pages(0))
        Assert.Contains("Annule et remplace la version n°1", pages(0))
        Assert.Contains("0001", pages(0))
        Assert.Contains("TOTAL", pages(0))
    End Sub

    <Fact>
    Public Sub DocListeVerifN98FromCheptel_UnEtatParCheptel_AnnulePourUnStockVide()
        Dim avecStock As Cheptel = InsererCheptel("68")
        InsererStockN98(avecStock, 3, New Date(2024, 1, 10))
        Dim sansStock As Cheptel = InsererCheptel("68")
        Dim nb As Integer

        ' Print runs inside an Action, so its returned count is captured in nb from within the
        ' lambda. The herd without stock is passed first.
        Dim pages As List(Of String) = PagesImprimees(Sub() nb = New Elevage.Editions.Documents.DocListeVerifN98FromCheptel(1).Print({sansStock, avecStock}))

        ' One document is counted and one page is printed, both for the herd that has stock.
        Assert.Equal(1, nb)
        Assert.Single(pages)
        Assert.Contains(avecStock.FormattedNumeroTiers, pages(0))
        ' The delivery date is expected in the current culture's short date format.
        Assert.Contains(New DateOnly(2024, 1, 10).ToShortDateString(), pages(0))
    End Sub

    <Fact>
    Public Sub DocListeVerifN98FromFacture_ImprimeLeStockDuCheptelDeLaCotisation()
        Dim typCot As TypeCotisation = ExportTests.InsererTypeCotisation("BO")
        Dim chept As Cheptel = InsererCheptel("67")
        InsererStockN98(chept, 2, New Date(2024, 1, 10))
        ' The invoice's ComplementCotisation supplies the contribution whose herd's stock is
        ' printed.
        Dim cot As Cotisation = Facture.Load(ExportTests.InsererFacture(typCot, chept, 1, 100D, "I")).ComplementCotisation

        Dim pages As List(Of String) = PagesImprimees(Sub() Call New Elevage.Editions.Documents.DocListeVerifN98FromFacture(1).Print({cot}))

        Assert.Single(pages)
        Assert.Contains(chept.FormattedNumeroTiers, pages(0))
        ' Tag 2's number, the herd number plus "0002", shows that this herd's stock is listed.
        Assert.Contains(chept.NumeroCheptel.Numero & "0002", pages(0))
    End Sub

    ''' <summary>A document of the detail of a herd's electronic tags ordered in 2025, as the derived documents write it.</summary>
    Private NotInheritable Class DetailBouclesElec
        Inherits Elevage.Editions.Documents.BaseDetailBoucleElecBovin(Of Cheptel)

        ''' <summary>
        ''' The base receives Nothing and 1. FactN10 is kept in the field for
        ''' OnDocumentBeginWriteData.
        ''' </summary>
        Public Sub New(factN10 As Integer)
            MyBase.New(Nothing, 1)
            Me.FactN10 = factN10
        End Sub

        Private ReadOnly FactN10 As Integer

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cheptel, WordDocument))
            ' The period is one fixed calendar year, so only tags ordered within it count. When
            ' WriteDocument returns False, Cancel is set for that herd.
            e.Cancel = Not WriteDocument(e, e.DataEntity, e.DataEntity.NumeroCheptel, New Periode(New Date(2025, 1, 1), New Date(2025, 12, 31)), FactN10, -1)
        End Sub
    End Class

    Private Shared Sub InsererBoucleElec(chept As Cheptel, numero As String, typeBoucle As String, typeElec As String, commande As Date)
        ' Unlike InsererStockN98, this tag gets an electronic type and an order date, but no
        ' delivery date or availability.
        Db.Exec("INSERT INTO ede.BOUC_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, TypeBoucle, TypeElectronique, DtCommande) VALUES ('FR', @p0, 'FR', @p1, @p2, @p3, @p4)",
                chept.NumeroCheptel.Numero, numero, typeBoucle, typeElec, commande)
    End Sub

    <Fact>
    Public Sub DetailBoucleElecBovin_EcritChampsEtTableaux_RemisAZeroApresImpression()
        Dim chept As Cheptel = InsererCheptel("68")
        Dim autre As Cheptel = InsererCheptel("68")
        Dim n As String = chept.NumeroCheptel.Numero
        ' Four HDX tags of type 4 are ordered on the same day. 01 to 03 are consecutive and 07
        ' stands apart.
        For Each suffixe As String In {"01", "02", "03", "07"}
            InsererBoucleElec(chept, n & suffixe, "4", "HDX", New Date(2025, 3, 1))
        Next
        ' An FDX tag ordered on the same day lands in its own row because its electronic type
        ' differs.
        InsererBoucleElec(chept, n & "10", "4", "FDX", New Date(2025, 3, 1))
        ' Three tags of type 8 are counted under NbR2Elec.
        For Each suffixe As String In {"21", "22", "23"}
            InsererBoucleElec(chept, n & suffixe, "8", "HDX", New Date(2025, 4, 1))
        Next
        ' This tag was ordered in the previous year, outside the document's period, so NbPairesN10
        ' is 5 and not 6.
        InsererBoucleElec(chept, n & "30", "4", "HDX", New Date(2024, 3, 1))
        ' The second herd gets a single type-4 tag inside the period. Its file is checked below.
        InsererBoucleElec(autre, autre.NumeroCheptel.Numero & "01", "4", "HDX", New Date(2025, 5, 1))

        ' Print returns one file per herd, in the order the herds are given.
        Dim fichiers As List(Of String) = New DetailBouclesElec(-1).Print({chept, autre})

        Assert.Equal(2, fichiers.Count)
        Dim lignes As String() = IO.File.ReadAllLines(fichiers(0))
        Assert.Contains("Cheptel: " & chept.FormattedNumeroTiers, lignes)
        Assert.Contains("NomEleveur: EARL DES TESTS", lignes)
        Assert.Contains("CPVille: 68000 COLMAR", lignes)
        Assert.Contains("NbPairesN10: 5", lignes)
        Assert.Contains("NbR2Elec: 3", lignes)
        Dim fmt As Func(Of String, String) = Function(s) New IdentifiantBovin("FR", n & s).IdentifiantBovinFormatted
        Dim cde As String = New DateOnly(2025, 3, 1).ToShortDateString()
        ' Skip(2) passes over the "[TabN10]" marker and the line after it. TakeWhile stops at the
        ' next section marker.
        Dim tabN10 As String() = lignes.SkipWhile(Function(l) l <> "[TabN10]").Skip(2).TakeWhile(Function(l) Not l.StartsWith("[")).ToArray()
        ' Consecutive numbers with the same type and order date fold into one row holding first
        ' number, last number, type, count and date. 01 to 03 give a row of 3, 07 gives a row of
        ' 1, and the FDX tag 10 gets its own row.
        Assert.Equal({String.Join(vbTab, fmt("01"), fmt("03"), "HDX", "3", cde), String.Join(vbTab, fmt("07"), fmt("07"), "HDX", "1", cde), String.Join(vbTab, fmt("10"), fmt("10"), "FDX", "1", cde)}, tabN10)
        ' TabR2Elec is the last section, so no TakeWhile is needed.
        Dim tabR2 As String() = lignes.SkipWhile(Function(l) l <> "[TabR2Elec]").Skip(2).ToArray()
        Assert.Equal(2, tabR2.Length)
        ' The three type-8 tags give two rows. The first holds 21, its type and date, an empty
        ' field, then 22.
        Assert.StartsWith(String.Join(vbTab, fmt("21"), "HDX", New DateOnly(2025, 4, 1).ToShortDateString(), "", fmt("22")), tabR2(0))

        lignes = IO.File.ReadAllLines(fichiers(1))
        Assert.Contains("NbPairesN10: 1", lignes)
        Assert.Single(lignes.SkipWhile(Function(l) l <> "[TabN10]").Skip(2).TakeWhile(Function(l) Not l.StartsWith("[")))
        Assert.Single(lignes.SkipWhile(Function(l) l <> "[TabR2Elec]").Skip(2))

        ' With the question answered No, printing with FactN10 = 4 yields no file. Finally
        ' restores Yes so that later tests see the usual answer.
        UserMessage.QuestionAnswer = UserMessageResponse.No
        Try
            Assert.Empty(New DetailBouclesElec(4).Print({chept}))
        Finally
            UserMessage.QuestionAnswer = UserMessageResponse.Yes
        End Try
    End Sub

End Class
