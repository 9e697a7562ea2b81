' Stand-in for the GallaTor framework (GallaTor.Objets.Core and .SqlServer), outside code that no
' registry serves: only the members that src/ calls, written from its callers.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>Where an entity stands against the database.</summary>
    Public Enum DataState
        ''' <summary>Created, never saved.</summary>
        NewNotPersistent = 0
        Insert = NewNotPersistent
        ''' <summary>As stored.</summary>
        Persistent = 1
        ''' <summary>Changed since it was loaded or saved.</summary>
        Modified = 2
        ''' <summary>Deleted from the database.</summary>
        Deleted = 3
        ''' <summary>Deleted before it was ever saved.</summary>
        DeletedNotPersistent = 4
    End Enum

    Public Interface ICopyable(Of T)
        Function Copy() As T
    End Interface

    Public Class ValidatingEventArgs
        Inherits EventArgs
        Public Property Validated As Boolean = True
    End Class

    ''' <summary>
    ''' Base of every business object: identity, change notifications, binary serialization
    ''' (written by InternalSerializeOwnedData, read back by InternalDeserializeOwnedData) and copy.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseEntity
        Implements ISerializable, INotifyPropertyChanged, INotifyPropertyChanging

        Protected Const WarnTitleSaisieIncomplete As String = "Saisie incomplète"
        Protected Const WarnTitleSaisieNonValide As String = "Saisie non valide"
        Protected Const WarnTitleSuppressionImpossible As String = "Suppression impossible"

        Private _Selected As Boolean

        <NonSerialized()> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        <NonSerialized()> Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

        ''' <summary>The service provider that the library's caller builds and hands in.</summary>
        Public Shared Property Services As IServiceProvider

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info)
            InternalDeserializeOwnedData(New SerializationReader(DirectCast(info.GetValue("data", GetType(Byte())), Byte())), Nothing)
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info)
            Dim writer As New SerializationWriter()
            InternalSerializeOwnedData(writer, Nothing)
            info.AddValue("data", writer.ToArray())
        End Sub

        Protected Overridable Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            writer.Write(_Selected)
        End Sub

        Protected Overridable Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            _Selected = reader.ReadBoolean()
        End Sub

        Public MustOverride ReadOnly Property IdentiteEntiteMetier As String
        Public MustOverride ReadOnly Property TypeEntiteMetier As String

        ''' <summary>A deep copy of the runtime type, made through the entity's own serialization.</summary>
        Protected Overridable Function CopyCore() As Object
            Dim writer As New SerializationWriter()
            writer.WriteObject(Me)
            Return New SerializationReader(writer.ToArray()).ReadObject()
        End Function

        Public Function Copy() As BaseEntity
            Return DirectCast(CopyCore(), BaseEntity)
        End Function

        Public Property Selected As Boolean
            Get
                Return _Selected
            End Get
            Set(value As Boolean)
                If _Selected = value Then Return
                OnPropertyChanging("Selected")
                _Selected = value
                OnPropertyChangedWithKeepDatastate("Selected")
            End Set
        End Property

        Protected Sub OnPropertyChanging(ParamArray propertyNames As String())
            For Each name As String In propertyNames
                RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(name))
                AfterPropertyChanging(name)
            Next
        End Sub

        Protected Overridable Sub OnPropertyChanged(ParamArray propertyNames As String())
            OnPropertyChangedWithKeepDatastate(propertyNames)
        End Sub

        ''' <summary>Announces a change without marking the entity as modified.</summary>
        Protected Sub OnPropertyChangedWithKeepDatastate(ParamArray propertyNames As String())
            For Each name As String In propertyNames
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
                AfterPropertyChanged(name)
            Next
        End Sub

        Protected Overridable Sub AfterPropertyChanging(propName As String)
        End Sub

        Protected Overridable Sub AfterPropertyChanged(propName As String)
        End Sub

    End Class

    ''' <summary>An entity filled from a row of the database.</summary>
    <Serializable()>
    Public MustInherit Class DataEntity
        Inherits BaseEntity

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            FillEntityFromDataRow(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected MustOverride Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)

        ''' <summary>The entity's row read again from the database.</summary>
        Protected MustOverride ReadOnly Property ReloadDataRow As DataRow

        ''' <summary>Reads the entity again from the database.</summary>
        Public Overridable Sub Reload()
            Dim dRow As DataRow = ReloadDataRow
            If dRow Is Nothing Then Throw New InvalidOperationException("L'entité " & TypeEntiteMetier & " n'existe plus dans la base de données.")
            FillEntityFromDataRow(dRow, 1)
        End Sub

        Protected Sub ThrowNoReloadSupportException()
            Throw New NotSupportedException("L'entité " & TypeEntiteMetier & " ne peut pas être relue.")
        End Sub

    End Class

    ''' <summary>
    ''' An entity that validates, saves and deletes itself through its worker: InternalSaveEntityToDatabase
    ''' gets the mode "I", "U" or "D"; the DependanceUpdate* hooks save what depends on it.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class UpdatableDataEntity
        Inherits DataEntity

        Public Const ModeInsert As String = "I"
        Public Const ModeUpdate As String = "U"
        Public Const ModeDelete As String = "D"

        <ThreadStatic()> Private Shared _SavesRunning As Integer

        ' No initializer: it would run after the base constructor and undo the deserialized state.
        Private _DataState As DataState
        Private _PrimaryKey As Object
        <NonSerialized()> Private _SavingMode As String

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            Me.New(dRow, rowPosition, False)
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer, bNoDatastateChangeToPersistant As Boolean)
            MyBase.New(dRow, rowPosition)
            If Not bNoDatastateChangeToPersistant Then _DataState = DataState.Persistent
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(CInt(_DataState))
            writer.WriteObject(_PrimaryKey)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _DataState = CType(reader.ReadOptimizedInt32(), DataState)
            _PrimaryKey = reader.ReadObject()
        End Sub

        Protected MustOverride ReadOnly Property UpdateDataWorker As DBWorker

        Public ReadOnly Property DataState As DataState
            Get
                Return _DataState
            End Get
        End Property

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return _DataState = DataState.NewNotPersistent OrElse _DataState = DataState.Modified
            End Get
        End Property

        Public ReadOnly Property DatabasePrimaryKeyValue As Object
            Get
                Return _PrimaryKey
            End Get
        End Property

        Protected Sub SetObjectDatabasePrimaryKeyValue(value As Object)
            _PrimaryKey = value
        End Sub

        Protected Overrides Sub OnPropertyChanged(ParamArray propertyNames As String())
            If _DataState = DataState.Persistent Then _DataState = DataState.Modified
            MyBase.OnPropertyChanged(propertyNames)
        End Sub

        ''' <summary>
        ''' Reads the entity again. One whose row is gone (its insert was rolled back) is new
        ''' again, without key.
        ''' </summary>
        Public Overrides Sub Reload()
            Dim dRow As DataRow = ReloadDataRow
            If dRow Is Nothing Then
                _DataState = DataState.NewNotPersistent
                _PrimaryKey = Nothing
                Return
            End If
            FillEntityFromDataRow(dRow, 1)
            _DataState = DataState.Persistent
        End Sub

        ''' <summary>True while a save runs: list changes it causes keep their owner's state.</summary>
        Public Shared Function GetElementIsProcessingMajSync(e As ListChangedEventArgs) As Boolean
            Return _SavesRunning > 0
        End Function

#Region "Validation"

        Public Function Validate() As Boolean
            Dim e As New ValidatingEventArgs()
            OnValidating(e)
            Return e.Validated
        End Function

        Protected Overridable Sub OnValidating(e As ValidatingEventArgs)
        End Sub

#End Region

#Region "Sauvegarde"

        ''' <summary>
        ''' Validates, then inserts (and saves the dependants after), or saves the dependants and
        ''' updates when changed. Returns False when validation or a save fails.
        ''' </summary>
        Public Overridable Function SaveToDatabase() As Boolean
            Select Case _DataState
                Case DataState.Deleted, DataState.DeletedNotPersistent
                    Return True
            End Select
            If Not Validate() Then Return False
            _SavesRunning += 1
            Try
                If _DataState = DataState.NewNotPersistent Then
                    Return RunSave(ModeInsert) AndAlso DependanceUpdateAfterAdding()
                End If
                If Not DependanceUpdateBeforeModifying() Then Return False
                If _DataState = DataState.Modified Then Return RunSave(ModeUpdate)
                Return True
            Finally
                _SavesRunning -= 1
            End Try
        End Function

        ''' <summary>
        ''' Deletes the entity from the database (after its dependants); an entity never saved is
        ''' only marked as deleted.
        ''' </summary>
        Public Overridable Function Delete() As Boolean
            Select Case _DataState
                Case DataState.Deleted, DataState.DeletedNotPersistent
                    Return True
                Case DataState.NewNotPersistent
                    _DataState = DataState.DeletedNotPersistent
                    Return True
            End Select
            _SavesRunning += 1
            Try
                Return DependanceUpdateBeforeDeleting() AndAlso RunSave(ModeDelete)
            Finally
                _SavesRunning -= 1
            End Try
        End Function

        Private Function RunSave(mode As String) As Boolean
            _SavingMode = mode
            Try
                Return InternalSaveEntityToDatabase(mode)
            Finally
                _SavingMode = Nothing
            End Try
        End Function

        ''' <summary>Writes the entity with the mode "I", "U" or "D". Each saved entity gives its own.</summary>
        Protected Overridable Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Throw New NotSupportedException("L'entité " & TypeEntiteMetier & " ne peut pas être enregistrée.")
        End Function

        Protected Overridable Function DependanceUpdateAfterAdding() As Boolean
            Return True
        End Function

        Protected Overridable Function DependanceUpdateBeforeModifying() As Boolean
            Return True
        End Function

        Protected Overridable Function DependanceUpdateBeforeDeleting() As Boolean
            Return True
        End Function

        Protected Shared Function FillParameter(value As Object) As Object
            Return SqlServerWorker.FillParameter(value)
        End Function

        Protected Function ExecuteNonQuery(cmdType As CommandType, cmdText As String, ParamArray parameters As DbParameter()) As QueryResult
            Return UpdateDataWorker.ExecuteNonQuery(cmdType, cmdText, parameters)
        End Function

        ''' <summary>
        ''' After a successful command: an insert takes the key that the command returned, and the
        ''' state becomes Persistent (Deleted after a delete).
        ''' </summary>
        Protected Function ProcessEntityWithUpdateResults(result As QueryResult) As Boolean
            If result Is Nothing OrElse Not result.Success Then Return False
            Select Case _SavingMode
                Case ModeDelete
                    _DataState = DataState.Deleted
                Case Else
                    If _SavingMode = ModeInsert AndAlso result.ReturnValue IsNot Nothing AndAlso Not TypeOf result.ReturnValue Is DBNull Then
                        _PrimaryKey = result.ReturnValue
                    End If
                    _DataState = DataState.Persistent
            End Select
            Return True
        End Function

        Protected Sub BeginTransaction()
            UpdateDataWorker.BeginTransaction()
        End Sub

        Protected Sub CommitTransaction()
            UpdateDataWorker.CommitTransaction()
        End Sub

        Protected Sub RollbackTransaction()
            UpdateDataWorker.RollbackTransaction()
        End Sub

#End Region

    End Class

End Namespace

Namespace GallaTor.Objets.Core.SqlServer

    ''' <summary>An updatable entity stored in a SQL Server database.</summary>
    <Serializable()>
    Public MustInherit Class SqlServerUpdatableDataEntity
        Inherits UpdatableDataEntity

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer, bNoDatastateChangeToPersistant As Boolean)
            MyBase.New(dRow, rowPosition, bNoDatastateChangeToPersistant)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>An updatable entity whose table keeps the date of its last update.</summary>
    <Serializable()>
    Public MustInherit Class SqlServerUpdatableDataEntityAvecHistoMaj
        Inherits SqlServerUpdatableDataEntity

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
