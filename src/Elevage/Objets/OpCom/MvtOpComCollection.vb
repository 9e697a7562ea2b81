' Reads weekly movement files, one semicolon-separated movement per line, into a collection of
' MvtOpCom. InnerLoad walks a FichierOpComCollection and handles only the selected files. For each
' one it reports progress and passes the file to Load, which calls LoadCsv, then appends that
' file's movements to one result collection. A file's status goes to EnCours, then to Traite on
' success or EnErreur on a caught parse or week error, and its selection is cleared afterwards.
' LoadAsync runs the same walk on the thread pool.
Imports System.Globalization
Imports System.IO
Imports System.Threading.Tasks
Imports GallaTor.Definitions
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Objets.OpCom
<Serializable()> _
Public NotInheritable Class MvtOpComCollection
    Inherits BaseEntityCollection(Of MvtOpCom)

#Region "Constructors"
    Private Sub New()
    End Sub

    Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

#Region "Serialization"
    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region "Public members"
    ''' <summary>
    ''' Adds the items one at a time through the single-item Add, and rejects a null sequence before
    ''' any item is added.
    ''' </summary>
    Public Overloads Sub Add(ByVal items As IEnumerable(Of MvtOpCom))
        If items Is Nothing Then
            Throw New ArgumentNullException("items")
        End If
        For Each item As MvtOpCom In items
            Me.Add(item)
        Next
    End Sub
#End Region

#Region "Shared factory members"
    Public Shared Function NewInstance() As MvtOpComCollection
        Return New MvtOpComCollection()
    End Function

    ''' <summary>
    ''' Builds an empty collection and fills it from the query result through the base
    ''' InitializeCollection.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of MvtOpCom)) As MvtOpComCollection
        Dim coll = NewInstance()
        coll.InitializeCollection(queryResult)
        Return coll
    End Function

    ''' <summary>
    ''' Synchronous form of the multi-file load, with no progress reporting.
    ''' </summary>
    Public Shared Function Load(ByVal files As FichierOpComCollection, ByVal decalage As Integer) As MvtOpComCollection
        Return InnerLoad(files, decalage, Nothing)
    End Function

    Public Shared Function Load(ByVal opFile As FichierOpCom, ByVal decalage As Integer) As MvtOpComCollection
        If opFile Is Nothing Then Throw New ArgumentNullException("opFile")
        Return LoadCsv(opFile, decalage)
    End Function

    Private Shared Function InnerLoad(ByVal files As FichierOpComCollection, ByVal decalage As Integer, ByVal progress As IProgress(Of ProgressInfo)) As MvtOpComCollection
        If files Is Nothing Then Throw New ArgumentNullException("files")
        Dim col As New MvtOpComCollection()

        Dim currentProgress As Integer = 0
        ' The maximum counts every file, selected or not, and currentProgress rises for each one;
        ' with five files of which only the third is selected, the single report reads 3 of 5.
        Dim maxProgress As Integer = files.Count

        For Each file In files
            currentProgress += 1

            If file.Selected Then
                Dim p As New ProgressInfo(currentProgress, maxProgress, file.FichierEllipsis)
                If progress IsNot Nothing Then
                    progress.Report(p)
                End If


                ' A malformed line (a non-numeric day, a short identifier, a wrong field count) or
                ' an empty file marks only this file EnErreur, like a day outside its week.
                Try
                    ' Exceptions outside the filter below, such as an IOException from reading the
                    ' file, propagate out of InnerLoad and end the whole load: this file stays
                    ' EnCours and selected, and the movements gathered so far are discarded.
                    file.SetStatut(StatutFichierOpCom.EnCours)
                    ' LoadCsv builds its own collection and returns it only after every line has
                    ' parsed, so a file that fails adds none of its movements.
                    col.Add(MvtOpComCollection.Load(file, decalage))
                    file.SetStatut(StatutFichierOpCom.Traite)
                Catch ex As Exception When TypeOf ex Is OpComImportException OrElse TypeOf ex Is InvalidCastException OrElse
                                           TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                    file.SetStatut(StatutFichierOpCom.EnErreur)
                End Try
                ' Cleared whether the file succeeded or was marked in error, so a later pass skips
                ' it unless it is selected again.
                file.Selected = False
            End If
        Next

        Return col

    End Function

    ''' <summary>
    ''' Every line, including the first, is parsed as a movement; blank lines are skipped. An empty
    ''' file makes First() throw.
    ''' </summary>
    Private Shared Function LoadCsv(ByVal opFile As FichierOpCom, ByVal decalage As Integer) As MvtOpComCollection
        If opFile Is Nothing Then Throw New ArgumentNullException("opFile")

        Dim col As New MvtOpComCollection()

        Dim lines As String() = File.ReadAllLines(opFile.Fichier.FullName)

        Using dt As New DataTable()
            dt.Locale = CultureInfo.InvariantCulture
            ' The column count comes from the first line only. A later line with more fields makes
            ' the ItemArray assignment throw, one with fewer leaves its trailing columns empty,
            ' and a first line with fewer than six fields makes the Column_6 lookup throw.
            Dim colCount As Integer = lines.First().Split(";"c).Length

            For i As Integer = 1 To colCount
                dt.Columns.Add(New DataColumn("Column_{0}".ToFormatInvariant(i), GetType(String)))
            Next

            For Each line As String In lines
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim fields = line.Split(";"c)

                Dim currentRow As DataRow = dt.Rows.Add()
                currentRow.ItemArray = fields
            Next

            For Each sourceRow As DataRow In dt.Rows

                ' Spaces are removed from identifiers, so "FR 1234 5678" becomes "FR12345678" and
                ' is split below into "FR" and "12345678"; the motif code is only trimmed.
                Dim idElevageSource As String = sourceRow("Column_1").ToString().Trim().Replace(" ", "")
                ' A non-numeric day makes CInt throw InvalidCastException.
                Dim jourMouvement As Integer = CInt(sourceRow("Column_2").ToString().Trim())
                Dim idElevageDestination As String = sourceRow("Column_3").ToString().Trim().Replace(" ", "")
                Dim codeMotif As String = sourceRow("Column_4").ToString().Trim()
                Dim idAnimal As String = sourceRow("Column_5").ToString().Trim().Replace(" ", "")
                Dim idMere As String = sourceRow("Column_6").ToString().Trim().Replace(" ", "")

                Dim dateMouvement As Date

                With opFile.Semaine
                    ' ContainsDay and GetDay both receive the caller's decalage, so the check and
                    ' the resulting date use the same offset.
                    If .ContainsDay(jourMouvement, decalage) = True Then
                        dateMouvement = .GetDay(jourMouvement, decalage)
                    Else
                        Throw New OpComImportException()
                    End If

                End With

                ' Herd identifiers need at least ten characters after space removal, two for the
                ' first part and eight for the second, and anything beyond is ignored. The animal
                ' identifier keeps everything after its first two characters. A shorter value
                ' makes Substring throw ArgumentOutOfRangeException, an ArgumentException that
                ' InnerLoad catches.
                Dim mouvement As New MvtOpCom(
                    New IdentifiantCheptel(idElevageSource.Substring(0, 2), idElevageSource.Substring(2, 8)),
                    New IdentifiantCheptel(idElevageDestination.Substring(0, 2), idElevageDestination.Substring(2, 8)),
                    codeMotif, dateMouvement, opFile.TypeMouvement,
                    New IdentifiantBovin(idAnimal.Substring(0, 2), idAnimal.Substring(2)),
                    New IdentifiantCheptel(idMere.Substring(0, 2), idMere.Substring(2, 8))
                    )
                col.Add(mouvement)

            Next

        End Using

        Return col

    End Function

    ''' <summary>
    ''' Runs InnerLoad on a thread pool thread, so file statuses and Selected flags change off the
    ''' caller's thread; ConfigureAwait(True) resumes the awaiting code on the captured context.
    ''' </summary>
    Public Shared Async Function LoadAsync(ByVal files As FichierOpComCollection, ByVal decalage As Integer, ByVal progress As IProgress(Of ProgressInfo)) As Task(Of MvtOpComCollection)
        Return Await Task.Run(Of MvtOpComCollection)(
            Function() InnerLoad(files, decalage, progress)
            ).ConfigureAwait(True)
    End Function

    Public Shared Async Function LoadAsync(ByVal files As FichierOpComCollection, ByVal decalage As Integer) As Task(Of MvtOpComCollection)
        Return Await Task.Run(Of MvtOpComCollection)(
            Function() InnerLoad(files, decalage, Nothing)
            ).ConfigureAwait(True)
    End Function
#End Region

End Class

End Namespace
