' Stand-in for the GallaTor framework (GallaTor.Data), outside code that no registry serves:
' only the members that src/ calls, written from its callers.
Imports System.Data.Common

Namespace GallaTor.Data

    Public Enum DataProcessingEventType
        BeginLoad
        LoadingData
        EndLoad
    End Enum

    Public Class BeginLoadDataEventArgs
        Inherits EventArgs
        Public Sub New(total As Integer, uid As Guid)
            Me.Total = total
            Me.Uid = uid
        End Sub
        Public ReadOnly Property Total As Integer
        Public ReadOnly Property Uid As Guid
    End Class

    Public Class DataLoadingEventArgs
        Inherits EventArgs
        Public Sub New(done As Integer, total As Integer, uid As Guid)
            Me.Done = done
            Me.Total = total
            Me.Uid = uid
        End Sub
        Public ReadOnly Property Done As Integer
        Public ReadOnly Property Total As Integer
        Public ReadOnly Property Uid As Guid
    End Class

    Public Class EndLoadDataEventArgs
        Inherits EventArgs
        Public Sub New(uid As Guid)
            Me.Uid = uid
        End Sub
        Public ReadOnly Property Uid As Guid
    End Class

    ''' <summary>Progress of a load: its kind and the details of that kind.</summary>
    Public Class DataProcessingEventArgs
        Inherits EventArgs
        Public Sub New(eventType As DataProcessingEventType, args As EventArgs)
            Me.EventType = eventType
            Me.Args = args
        End Sub
        Public ReadOnly Property EventType As DataProcessingEventType
        Public ReadOnly Property Args As EventArgs
    End Class

    ''' <summary>Outcome of a command that changes data.</summary>
    Public Class QueryResult

        Public Sub New()
        End Sub

        ''' <summary>The outcome of a command that reports its affected rows (negative: failed).</summary>
        Public Sub New(rowsAffected As Int32)
            Me.RowsAffected = rowsAffected
            Success = rowsAffected >= 0
        End Sub

        Public Property Success As Boolean
        Public Property RowsAffected As Integer
        ''' <summary>First value of the first row that the command returned, if any (a new id).</summary>
        Public Property ReturnValue As Object
    End Class

    ''' <summary>
    ''' Base of the data workers. A transaction begun on a worker is shared by every worker of the
    ''' same connection in the same flow until it is committed or rolled back.
    ''' </summary>
    Public MustInherit Class DBWorker

        ''' <summary>Raised at the beginning, during and at the end of each table load.</summary>
        Public Event DataProcessing As EventHandler(Of DataProcessingEventArgs)

        Public MustOverride Sub BeginTransaction()
        Public MustOverride Sub CommitTransaction()
        Public MustOverride Sub RollbackTransaction()

        ''' <summary>Runs a command that changes data.</summary>
        Public MustOverride Function ExecuteNonQuery(cmdType As CommandType, cmdText As String, ParamArray parameters As DbParameter()) As QueryResult

        ''' <summary>
        ''' Fills a table from a reader, raising BeginLoad, LoadingData per row and EndLoad to the
        ''' handler and to the DataProcessing event.
        ''' </summary>
        Protected Function LoadTable(reader As DbDataReader, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
            Dim dt As New DataTable()
            dt.Load(reader)
            Dim uid As Guid = Guid.NewGuid()
            Raise(handler, New DataProcessingEventArgs(DataProcessingEventType.BeginLoad, New BeginLoadDataEventArgs(dt.Rows.Count, uid)))
            For i As Integer = 1 To dt.Rows.Count
                Raise(handler, New DataProcessingEventArgs(DataProcessingEventType.LoadingData, New DataLoadingEventArgs(i, dt.Rows.Count, uid)))
            Next
            Raise(handler, New DataProcessingEventArgs(DataProcessingEventType.EndLoad, New EndLoadDataEventArgs(uid)))
            Return dt
        End Function

        Private Sub Raise(handler As EventHandler(Of DataProcessingEventArgs), e As DataProcessingEventArgs)
            ' Listeners connected through DataProcessing receive each event once; a handler passed
            ' directly and not connected receives it too.
            Dim connected As Boolean = DataProcessingEvent IsNot Nothing AndAlso handler IsNot Nothing AndAlso
                DataProcessingEvent.GetInvocationList().Contains(handler)
            RaiseEvent DataProcessing(Me, e)
            If handler IsNot Nothing AndAlso Not connected Then handler.Invoke(Me, e)
        End Sub

    End Class

End Namespace
