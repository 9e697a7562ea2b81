Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.IO.Abstractions
Imports Lordaren.Elevage.Objets.OpCom
Imports Lordaren.Elevage.Objets.Arsoe

''' <summary>Fichiers de mouvements OpCom : recherche, import, statuts, archivage, icône.</summary>
Public Class OpComTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp directory, since xUnit builds a new
    ''' instance per test, so no test sees another's files.
    ''' </summary>
    Private ReadOnly _Racine As String = Path.Combine(Path.GetTempPath(), "opcom-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive and also removes the .old files left by archiving.
        If Directory.Exists(_Racine) Then Directory.Delete(_Racine, True)
    End Sub

    ''' <summary>Ecrit racine/annee/semaine/nom avec une ligne de mouvement par jour du mois donné.</summary>
    Private Function Fichier(annee As String, semaine As String, nom As String, ParamArray jours As Integer()) As String
        ' Builds the root/year/week layout that StructureAnneeSemaine searches.
        Dim dossier As String = Path.Combine(_Racine, annee, semaine)
        Directory.CreateDirectory(dossier)
        Dim chemin As String = Path.Combine(dossier, nom)
        ' Only the second field varies. It holds a day of the month, which the import places in
        ' the folder's week. The first and fifth fields become OpCom and Bovin.
        File.WriteAllLines(chemin, jours.Select(Function(j) "FR 12345678;" & j & ";FR87654321;M1;FR1234567890;FR11223344"))
        Return chemin
    End Function

    Private Function Racine() As IDirectoryInfo
        Return New FileSystem().DirectoryInfo.New(_Racine)
    End Function

    Private Function Trouver() As FichierOpComCollection
        ' E*.csv files become entries and S*.csv files exits.
        Return FichierOpComCollection.Load(Racine(), "E*.csv", "S*.csv", FindFilesOpComMode.StructureAnneeSemaine)
    End Function

    ''' <summary>Note chaque avancement à l'instant où il est signalé.</summary>
    Private NotInheritable Class Suivi
        Implements IProgress(Of ProgressInfo)
        ''' <summary>
        ''' A ConcurrentQueue keeps reports in arrival order even if Report is called from another
        ''' thread.
        ''' </summary>
        Public ReadOnly Recus As New ConcurrentQueue(Of String)
        Public Sub Report(value As ProgressInfo) Implements IProgress(Of ProgressInfo).Report
            ' Each report becomes "value/maximum name", e.g. "2/3 E2.csv".
            Recus.Enqueue(value.Valeur & "/" & value.Maximum & " " & Path.GetFileName(value.Texte))
        End Sub
    End Class

    <Fact>
    Public Sub FichierOpComCollection_TrouveLesFichiersTriesParSemainePuisType()
        ' Files are written out of order, so the assertion shows the sorting.
        Fichier("2024", "S06", "E1.csv", 5)
        Fichier("2024", "S05", "S1.csv", 29)
        Fichier("2024", "S05", "E1.csv", 30)
        ' notes.txt matches neither pattern.
        Fichier("2024", "S05", "notes.txt", 30)

        Dim fichiers As FichierOpComCollection = Trouver()

        ' Week 5 comes before week 6, and within a week the entry comes before the exit.
        Assert.Equal({"2024-W05 Entrée E1.csv", "2024-W05 Sortie S1.csv", "2024-W06 Entrée E1.csv"},
                     fichiers.Select(Function(f) f.Semaine.NotationISO & " " & f.LibelleTypeMouvement & " " & f.Fichier.Name))
        Assert.Equal("2024 - 05", fichiers(0).LibelleSemaine)
        Assert.Equal("..." & Path.DirectorySeparatorChar & Path.Combine("2024", "S05", "E1.csv"), fichiers(0).FichierEllipsis)
        Assert.All(fichiers, Sub(f) Assert.Equal(StatutFichierOpCom.NonTraite, f.Statut))
    End Sub

    <Fact>
    Public Sub FichierOpComCollection_ExigeLeModeEtLesDeuxMotifs_EtPrendUnFichierDesDeuxMotifsDeuxFois()
        ' ES.csv matches both E*.csv and *S.csv.
        Fichier("2024", "S05", "ES.csv", 30)
        Assert.Throws(Of ArgumentException)(Sub() FichierOpComCollection.Load(Racine(), "E*.csv", "S*.csv", FindFilesOpComMode.NonDefini))
        Assert.Throws(Of ArgumentNullException)(Sub() FichierOpComCollection.Load(Racine(), "E*.csv", "", FindFilesOpComMode.StructureAnneeSemaine))

        Dim fichiers As FichierOpComCollection = FichierOpComCollection.Load(Racine(), "E*.csv", "*S.csv", FindFilesOpComMode.StructureAnneeSemaine)
        ' The same file is listed twice, once as each movement type.
        Assert.Equal({TypeMouvementOpCom.Entree, TypeMouvementOpCom.Sortie}, fichiers.Select(Function(f) f.TypeMouvement))
    End Sub

    <Fact>
    Public Async Function FichierOpComCollection_LoadAsync_SignaleChaqueFichier() As Task
        Fichier("2024", "S05", "E1.csv", 30)
        Fichier("2024", "S05", "S1.csv", 30)
        Fichier("2024", "S06", "E2.csv", 5)
        Dim suivi As New Suivi()

        Dim fichiers As FichierOpComCollection = Await FichierOpComCollection.LoadAsync(Racine(), "E*.csv", "S*.csv", FindFilesOpComMode.StructureAnneeSemaine, suivi)

        Assert.Equal(3, fichiers.Count)
        ' The counter runs from 1 to 3 as files are found.
        Assert.Equal({"1/3", "2/3", "3/3"}, suivi.Recus.Select(Function(r) r.Split(" "c)(0)))
        ' The last report names S1.csv rather than E2.csv, which sorts last, so reports follow
        ' search order, not the collection's order.
        Assert.Equal("3/3 S1.csv", suivi.Recus.Last())
    End Function

    <Fact>
    Public Sub MvtOpComCollection_ImporteLesFichiersChoisisEtMarqueLeursStatuts()
        ' Week 5 of 2024 runs from Monday 29 January to Sunday 4 February.
        Fichier("2024", "S05", "E1.csv", 29, 1)      ' lundi 29 janvier, jeudi 1er février
        Fichier("2024", "S05", "S1.csv", 30, 10)     ' le 10 n'est pas dans la semaine
        ' Adds a trailing empty line, which gives no extra movement.
        File.AppendAllText(Fichier("2024", "S06", "E2.csv", 5), Environment.NewLine)
        ' The day field "x" is not a number.
        File.WriteAllText(Path.Combine(_Racine, "2024", "S06", "S2.csv"), "FR 12345678;x;FR87654321;M1;FR1234567890;FR11223344")
        ' Sorted order is 0 W05 E1, 1 W05 S1, 2 W06 E2, 3 W06 S2. Index 2 stays unselected.
        Dim fichiers As FichierOpComCollection = Trouver()
        fichiers(0).Selected = True
        fichiers(1).Selected = True
        fichiers(3).Selected = True
        Dim vus As New List(Of StatutFichierOpCom)
        AddHandler fichiers(0).PropertyChanged, Sub(s, e) If e.PropertyName = "Statut" Then vus.Add(fichiers(0).Statut)

        Dim mvts As MvtOpComCollection = MvtOpComCollection.Load(fichiers, 0)

        Assert.Equal({StatutFichierOpCom.EnCours, StatutFichierOpCom.Traite}, vus)
        Assert.Equal({StatutFichierOpCom.Traite, StatutFichierOpCom.EnErreur, StatutFichierOpCom.NonTraite, StatutFichierOpCom.EnErreur}, fichiers.Select(Function(f) f.Statut))
        Assert.Equal(1, fichiers.NombreFichiersTraites)
        Assert.Equal(2, fichiers.NombreFichiersEnErreur)
        ' Loading clears every selection.
        Assert.All(fichiers, Sub(f) Assert.False(f.Selected))
        ' S1's valid day 30 is not returned: nothing from a file in error reaches the result.
        Assert.Equal({New Date(2024, 1, 29), New Date(2024, 2, 1)}, mvts.Select(Function(m) m.DateMouvement))
        fichiers(2).Selected = True
        ' E2's blank line adds no movement, so only 5 February comes back.
        Assert.Equal({New Date(2024, 2, 5)}, MvtOpComCollection.Load(fichiers, 0).Select(Function(m) m.DateMouvement))
        ' The space in "FR 12345678" is dropped: code FR, number 12345678.
        Assert.Equal("FR12345678", mvts(0).OpCom.CodePays & mvts(0).OpCom.Numero)
        Assert.Equal("FR1234567890", mvts(0).Bovin.CodePays & mvts(0).Bovin.Numero)
        Assert.Equal(TypeMouvementOpCom.Entree, mvts(0).TypeMouvement)

        fichiers.ResetAllStatut()
        Assert.All(fichiers, Sub(f) Assert.Equal(StatutFichierOpCom.NonTraite, f.Statut))
    End Sub

    <Fact>
    Public Async Function MvtOpComCollection_JourHorsSemaine_SelonLeDecalage() As Task
        ' Saturday 27 January falls two days before week 5. Friday 2 February lies inside it.
        Fichier("2024", "S05", "E1.csv", 27, 2)      ' samedi 27 janvier, vendredi 2 février
        Dim fichiers As FichierOpComCollection = Trouver()

        ' Single-file Load with offset 0 rejects the Saturday.
        Assert.Throws(Of OpComImportException)(Sub() MvtOpComCollection.Load(fichiers(0), 0))
        ' An offset of -2 accepts 27 January to 2 February. A single-file load leaves the status
        ' unchanged.
        Assert.Equal({New Date(2024, 1, 27), New Date(2024, 2, 2)}, MvtOpComCollection.Load(fichiers(0), -2).Select(Function(m) m.DateMouvement))
        Assert.Equal(StatutFichierOpCom.NonTraite, fichiers(0).Statut)

        fichiers(0).Selected = True
        Dim suivi As New Suivi()
        ' The collection load marks the status and reports once per selected file.
        Dim mvts As MvtOpComCollection = Await MvtOpComCollection.LoadAsync(fichiers, -2, suivi)
        Assert.Equal(2, mvts.Count)
        Assert.Equal(StatutFichierOpCom.Traite, fichiers(0).Statut)
        Assert.Equal({"1/1 E1.csv"}, suivi.Recus)
    End Function

    <Fact>
    Public Sub FichierOpCom_ArchiveUnFichierTraiteEnOld()
        Dim traite As String = Fichier("2024", "S05", "E1.csv", 30)
        Dim nonTraite As String = Fichier("2024", "S05", "S1.csv", 30)
        Dim fichiers As FichierOpComCollection = Trouver()
        fichiers(0).Selected = True
        ' Loading marks file 0 as Traite, which archiving needs.
        MvtOpComCollection.Load(fichiers, 0)

        ' Archiving renames the file to .old and resets its status.
        Assert.True(fichiers(0).Archiver())
        Assert.False(File.Exists(traite))
        Assert.True(File.Exists(Path.ChangeExtension(traite, ".old")))
        Assert.Equal(StatutFichierOpCom.NonTraite, fichiers(0).Statut)
        ' A file that was not processed is not archived and stays where it is.
        Assert.False(fichiers(1).Archiver())
        Assert.True(File.Exists(nonTraite))

        Dim sansExtension As String = Fichier("2024", "S05", "E2", 30)
        ' Patterns without a wildcard match the extensionless names exactly.
        fichiers = FichierOpComCollection.Load(Racine(), "E2", "S2", FindFilesOpComMode.StructureAnneeSemaine)
        fichiers(0).Selected = True
        MvtOpComCollection.Load(fichiers, 0)
        Assert.True(fichiers(0).Archiver())
        ' A name without extension gets ".old" appended.
        Assert.True(File.Exists(sansExtension & ".old"))
    End Sub

    <Fact>
    Public Sub MvtOpCom_IdentiteEntiteMetier_DistingueLesBovinsSansCentreNiCulture()
        Dim opCom As New IdentifiantCheptel("FR", "12345678")
        Dim client As New IdentifiantCheptel("FR", "87654321")
        ' The two movements differ only in the animal number.
        Dim premier As New MvtOpCom(opCom, client, "EARL", New Date(2024, 1, 29), TypeMouvementOpCom.Entree, New IdentifiantBovin("FR", "1234567890"), Nothing)
        Dim second As New MvtOpCom(opCom, client, "EARL", New Date(2024, 1, 29), TypeMouvementOpCom.Entree, New IdentifiantBovin("FR", "1234567891"), Nothing)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture

        Dim identite As String = premier.IdentiteEntiteMetier
        ' Switches to another culture to show the identity string does not depend on it. Finally
        ' restores the culture for later tests.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo(If(culture.Name = "fr-FR", "en-US", "fr-FR"))
        Try
            Assert.Equal(identite, premier.IdentiteEntiteMetier)
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
        Assert.NotEqual(identite, second.IdentiteEntiteMetier)
    End Sub

    <Fact>
    Public Sub FichierOpCom_ImageStatut_DonneUneIconeParStatut()
        Fichier("2024", "S05", "E1.csv", 30)
        ' Day 10 lies outside week 5, so file 1 ends in error.
        Fichier("2024", "S05", "S1.csv", 10)
        Dim fichiers As FichierOpComCollection = Trouver()
        ' The list starts with the icon of the initial status.
        Dim images As New List(Of Bitmap) From {fichiers(0).ImageStatut}
        AddHandler fichiers(0).PropertyChanged, Sub(s, e) If e.PropertyName = "ImageStatut" Then images.Add(fichiers(0).ImageStatut)
        fichiers(0).Selected = True
        fichiers(1).Selected = True

        MvtOpComCollection.Load(fichiers, 0)
        ' File 1's icon after its failed load.
        images.Add(fichiers(1).ImageStatut)

        Assert.Equal(4, images.Count)   ' NonTraite, EnCours, Traite, EnErreur
        Assert.All(images, Sub(i) Assert.Equal(New Size(16, 16), i.Size))
    End Sub

End Class
