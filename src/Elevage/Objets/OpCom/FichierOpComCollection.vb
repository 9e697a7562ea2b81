' Scans a directory tree for entry and exit files, wraps each path in a FichierOpCom tagged with
' its movement type, and returns them as a collection sorted by week. Load and both LoadAsync
' overloads all go through InnerLoad, which checks the arguments and dispatches on the search
' mode; only the year/week structure mode builds a result. The async overloads run the same
' synchronous scan on the thread pool. Once loaded, the collection counts its files by processing
' status and can reset every file's status.
Imports System.Runtime.Serialization
Imports System.Security
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Extensions
Imports GallaTor.Legacy.UI.Core
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports System.IO
Imports System.IO.Abstractions
Imports System.Runtime.CompilerServices

Namespace Elevage.Objets.OpCom
<Serializable()> _
Public NotInheritable Class FichierOpComCollection
    Inherits BaseEntityCollection(Of FichierOpCom)

#Region " SerializationInfo "

    ''' <summary>
    ''' Private, so instances are created only through NewInstance or the Load methods.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor; restoring the items is left entirely to the base collection.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    <SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region " Propriétés en Lecture "

    ''' <summary>Nombre de fichiers ayant été traités avec succès.</summary>
    Public ReadOnly Property NombreFichiersTraites() As Integer
        Get
            ' Recounts on each read by scanning every item, so the cost grows with the collection;
            ' an empty collection gives 0.
            Return Items.Where(Function(f) f.Statut = StatutFichierOpCom.Traite).Count()
        End Get
    End Property

    ''' <summary>Nombre de fichiers ayant été traités en erreur.</summary>
    Public ReadOnly Property NombreFichiersEnErreur() As Integer
        Get
            Return Items.Where(Function(f) f.Statut = StatutFichierOpCom.EnErreur).Count()
        End Get
    End Property

#End Region

#Region " Méthodes métier "

    ''' <summary>Réinitialise tous les statuts des fichiers OpComs.</summary>
    Public Sub ResetAllStatut()
        ' Delegates to each file and leaves the collection's membership and order unchanged.
        For Each fic As FichierOpCom In Items
            fic.ResetStatut()
        Next fic
    End Sub

#End Region

#Region " Méthodes New "

    Public Shared Function NewInstance() As FichierOpComCollection
        Return New FichierOpComCollection
    End Function

    Public Shared Function NewInstance(queryResult As IEnumerable(Of FichierOpCom)) As FichierOpComCollection
        Dim inst As FichierOpComCollection = NewInstance()
        ' The collection starts empty and is then filled from the sequence, which is enumerated
        ' here; this is how the sorted result of a load becomes the returned collection.
        inst.InitializeCollection(queryResult)
        Return inst
    End Function

#End Region

#Region " Méthodes DataPortal "

    Public Shared Function Load(rootDir As IDirectoryInfo, entreFilePattern As String, sortieFilePattern As String, _
                                mode As FindFilesOpComMode) As FichierOpComCollection
        ' Synchronous path with no progress reporting.
        Return InnerLoad(rootDir, entreFilePattern, sortieFilePattern, mode, Nothing)
    End Function

    Private Shared Function InnerLoad(rootDir As IDirectoryInfo, entreFilePattern As String, sortieFilePattern As String, _
                                      mode As FindFilesOpComMode, progress As IProgress(Of ProgressInfo)) As FichierOpComCollection
        ArgumentNullException.ThrowIfNull(rootDir, NameOf(rootDir))
        ' An empty pattern is rejected like a null one, with ArgumentNullException in both cases.
        If String.IsNullOrEmpty(entreFilePattern) Then Throw New ArgumentNullException("entreFilePattern")
        If String.IsNullOrEmpty(sortieFilePattern) Then Throw New ArgumentNullException("sortieFilePattern")

        Dim res As FichierOpComCollection
        ' NonDefini and any unhandled enum value both throw ArgumentException, so res is assigned
        ' whenever the Select completes.
        Select Case mode
            Case FindFilesOpComMode.NonDefini
                ' Mode non défini.
                Throw New ArgumentException("Le mode de recherche n'est pas défini.", "mode")
            Case FindFilesOpComMode.StructureAnneeSemaine
                res = LoadStructureAnneeSemaine(rootDir, entreFilePattern, sortieFilePattern, progress)
            Case Else
                ' Mode non reconnu.
                Throw New ArgumentException("La valeur {0} de mode de recherche n'est pas reconnue.".ToFormatInvariant(mode), "mode")
        End Select

        Return res
    End Function

    Private Shared Function LoadStructureAnneeSemaine(rootDir As IDirectoryInfo, entreFilePattern As String, sortieFilePattern As String, _
                                                      progress As IProgress(Of ProgressInfo)) As FichierOpComCollection
        ArgumentNullException.ThrowIfNull(rootDir, NameOf(rootDir))
        If String.IsNullOrEmpty(entreFilePattern) Then Throw New ArgumentNullException("entreFilePattern")
        If String.IsNullOrEmpty(sortieFilePattern) Then Throw New ArgumentNullException("sortieFilePattern")

        ' Working list only; the returned collection is a new one built from it after sorting. The
        ' second OrderBy is a stable sort, so files end up ordered by Semaine and, within the same
        ' week, by movement type.
        Dim res As New FichierOpComCollection

        ' Both searches go through the directory's file-system abstraction and include all
        ' subdirectories; a file matching both patterns is listed twice, once as an entry and once
        ' as an exit.
        Dim entreFiles As String() = rootDir.FileSystem.Directory.GetFiles(rootDir.FullName, entreFilePattern, SearchOption.AllDirectories)
        Dim sortieFiles As String() = rootDir.FileSystem.Directory.GetFiles(rootDir.FullName, sortieFilePattern, SearchOption.AllDirectories)

        ' Suivi de progression.
        Dim nb As Integer = 0
        ' One counter spans both loops, so with 3 entry and 2 exit files progress runs 1/5 to 3/5,
        ' then 4/5 to 5/5.
        Dim total As Integer = entreFiles.Length + sortieFiles.Length

        For Each fic As String In entreFiles
            nb += 1
            ' Progress is optional, and Nothing skips reporting; each report is sent before its
            ' file is added.
            If progress IsNot Nothing Then progress.Report(New ProgressInfo(nb, total, fic))
            res.Add(New FichierOpCom(fic, TypeMouvementOpCom.Entree, FindFilesOpComMode.StructureAnneeSemaine))
        Next fic
        For Each fic As String In sortieFiles
            nb += 1
            If progress IsNot Nothing Then progress.Report(New ProgressInfo(nb, total, fic))
            res.Add(New FichierOpCom(fic, TypeMouvementOpCom.Sortie, FindFilesOpComMode.StructureAnneeSemaine))
        Next fic

        ' Tri.
        Return NewInstance(res.OrderBy(Function(f) f.TypeMouvement).OrderBy(Function(f1) f1.Semaine))
    End Function

    Public Overloads Shared Async Function LoadAsync(rootDir As IDirectoryInfo, entreFilePattern As String, sortieFilePattern As String, _
                                                     mode As FindFilesOpComMode) As Task(Of FichierOpComCollection)
        ' Task.Run moves the blocking scan and sort off the caller's thread, and
        ' ConfigureAwait(True) resumes on the captured context; argument exceptions surface when
        ' the task is awaited.
        Return Await Task.Run(Function() InnerLoad(rootDir, entreFilePattern, sortieFilePattern, mode, Nothing)).ConfigureAwait(True)
    End Function

    Public Overloads Shared Async Function LoadAsync(rootDir As IDirectoryInfo, entreFilePattern As String, sortieFilePattern As String, _
                                                     mode As FindFilesOpComMode, progress As IProgress(Of ProgressInfo)) As Task(Of FichierOpComCollection)
        ' Same as the overload above, but passes progress through to the scan loops.
        Return Await Task.Run(Function() InnerLoad(rootDir, entreFilePattern, sortieFilePattern, mode, progress)).ConfigureAwait(True)
    End Function

#End Region

End Class
End Namespace
