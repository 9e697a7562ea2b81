' Stand-in for the GallaTor framework (GallaTor.Objets.Core), outside code that no registry serves:
' only the members that src/ calls, written from its callers.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports GallaTor.Data

Namespace GallaTor.Objets.Core

    ''' <summary>A collection of entities, whatever their type.</summary>
    Public Interface IEntityCollection
        Inherits IBindingList
    End Interface

    ''' <summary>A bindable list of entities, serialized with its items.</summary>
    <Serializable()>
    Public MustInherit Class BaseEntityCollection(Of T As BaseEntity)
        Inherits BindingList(Of T)
        Implements ISerializable, IEntityCollection

        Private _LectureSeule As Boolean
        <NonSerialized()> Private _ListChangedLock As Guid

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info)
            InitializeCollection(DirectCast(info.GetValue("items", GetType(T())), T()))
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info)
            info.AddValue("items", Me.ToArray())
        End Sub

        ''' <summary>Replaces the items by the given ones.</summary>
        Protected Sub InitializeCollection(queryResult As IEnumerable(Of T))
            Dim raise As Boolean = RaiseListChangedEvents
            RaiseListChangedEvents = False
            ClearItems()
            If queryResult IsNot Nothing Then
                For Each item As T In queryResult.ToList()
                    Add(item)
                Next
            End If
            RaiseListChangedEvents = raise
            If raise Then ResetBindings()
        End Sub

        Public Overloads Sub Add(items As IEnumerable(Of T))
            For Each item As T In items.ToList()
                Add(item)
            Next
        End Sub

        ''' <summary>When set, items can't be added or removed.</summary>
        Public Property LectureSeule As Boolean
            Get
                Return _LectureSeule
            End Get
            Set(value As Boolean)
                _LectureSeule = value
                AllowNew = Not value
                AllowRemove = Not value
            End Set
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            If _LectureSeule Then Throw New InvalidOperationException("La collection est en lecture seule.")
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            If _LectureSeule Then Throw New InvalidOperationException("La collection est en lecture seule.")
            MyBase.RemoveItem(index)
        End Sub

        ''' <summary>Stops ListChanged until UnlockListChangedEvent is called with the returned key.</summary>
        Protected Function LockListChangedEvent() As Guid
            If _ListChangedLock <> Guid.Empty Then Return Guid.Empty
            _ListChangedLock = Guid.NewGuid()
            RaiseListChangedEvents = False
            Return _ListChangedLock
        End Function

        Protected Sub UnlockListChangedEvent(lockId As Guid)
            If lockId = Guid.Empty OrElse lockId <> _ListChangedLock Then Return
            _ListChangedLock = Guid.Empty
            RaiseListChangedEvents = True
        End Sub

    End Class

    ''' <summary>Entities filled from the rows of a table through each type's New(DataRow, Integer).</summary>
    <Serializable()>
    Public MustInherit Class BaseDataEntityCollection(Of T As DataEntity)
        Inherits BaseEntityCollection(Of T)

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub Fill(dataTable As DataTable)
            Fill(True, False, dataTable)
        End Sub

        Public Sub Fill(clearBefore As Boolean, dataTable As DataTable)
            Fill(clearBefore, False, dataTable)
        End Sub

        ''' <summary>Adds one entity per row (after clearing the list when asked).</summary>
        Public Sub Fill(clearBefore As Boolean, raiseItemEvents As Boolean, dataTable As DataTable)
            ArgumentNullException.ThrowIfNull(dataTable)
            Dim ctor As ConstructorInfo = GetType(T).GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(DataRow), GetType(Integer)}, Nothing)
            If ctor Is Nothing Then Throw New MissingMethodException(GetType(T).FullName, "New(DataRow, Integer)")
            Dim raise As Boolean = RaiseListChangedEvents
            RaiseListChangedEvents = raiseItemEvents
            If clearBefore Then ClearItems()
            Dim position As Integer = 0
            For Each dRow As DataRow In dataTable.Rows
                position += 1
                Try
                    Add(DirectCast(ctor.Invoke({dRow, position}), T))
                Catch ex As TargetInvocationException
                    Throw ex.InnerException
                End Try
            Next
            RaiseListChangedEvents = raise
            If raise Then ResetBindings()
        End Sub

        ''' <summary>Adds one entity built by the caller, as row position of total rows of the load uid.</summary>
        Public Sub Fill(clearBefore As Boolean, item As T, position As Integer, total As Integer, uid As Guid)
            If clearBefore Then ClearItems()
            Add(item)
        End Sub

        ''' <summary>Relays the worker's progress events to the handler while the collection loads.</summary>
        Public Shared Sub ConnectDataProcessingEvents(collection As Object, worker As DBWorker, handler As EventHandler(Of DataProcessingEventArgs))
            If worker IsNot Nothing AndAlso handler IsNot Nothing Then AddHandler worker.DataProcessing, handler
        End Sub

        Public Shared Sub DisconnectDataProcessingEvents(collection As Object, worker As DBWorker, handler As EventHandler(Of DataProcessingEventArgs))
            If worker IsNot Nothing AndAlso handler IsNot Nothing Then RemoveHandler worker.DataProcessing, handler
        End Sub

    End Class

    ''' <summary>
    ''' Entities that are saved together: removed items are deleted from the database by
    ''' SaveToDatabase, the others are saved when changed.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseUpdatableDataEntityCollection(Of T As UpdatableDataEntity)
        Inherits BaseDataEntityCollection(Of T)

        Private ReadOnly _DeletedItems As New List(Of T)

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected MustOverride ReadOnly Property UpdateDataWorker As DBWorker

        ''' <summary>Items not marked as deleted.</summary>
        Protected ReadOnly Property ActiveItems As IEnumerable(Of T)
            Get
                Return Items.Where(Function(i) i.DataState <> DataState.Deleted AndAlso i.DataState <> DataState.DeletedNotPersistent).ToList()
            End Get
        End Property

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As T = Items(index)
            MyBase.RemoveItem(index)
            If item.DataState <> DataState.NewNotPersistent Then _DeletedItems.Add(item)
        End Sub

        Protected Overrides Sub ClearItems()
            _DeletedItems?.Clear()
            MyBase.ClearItems()
        End Sub

        ''' <summary>Marks every item for deletion; SaveToDatabase deletes them.</summary>
        Public Sub DeleteAll()
            While Count > 0
                RemoveAt(Count - 1)
            End While
        End Sub

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return _DeletedItems.Count > 0 OrElse Items.Any(Function(i) i.IsDirty)
            End Get
        End Property

        Public Function SaveToDatabase() As Boolean
            For Each item As T In _DeletedItems.ToList()
                If Not item.Delete() Then Return False
                _DeletedItems.Remove(item)
            Next
            For Each item As T In Items.ToList()
                If item.IsDirty AndAlso Not item.SaveToDatabase() Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace
