' Loads collections of CheptelAsda entities from SQL Server stored procedures in three ways: by
' herd number, by an active-only flag over all rows, or by an ASDA type with a search date. Each
' public Load overload checks its argument and passes it, with or without a progress handler, to
' one of three private loaders. Every loader follows the same sequence: create a data worker and
' an empty collection, attach the handler's events, run the procedure, fill the collection from
' the returned table, then detach the events. A missing table makes the loader return Nothing
' rather than an empty collection.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient


Namespace Elevage.Objets.Gds

  ''' <summary>
  ''' Both constructors are private, so instances come only from the shared NewInstance and Load
  ''' members.
  ''' </summary>
  <Serializable()> Public NotInheritable Class CheptelAsdaCollection : Inherits NewBaseEdeUpdatableDataEntityCollection(Of CheptelAsda)

#Region "Constructeur de la classe..."
    Private Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor; all state is restored by the base collection.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Passes all serialized state to the base collection, since this class holds no fields of its
    ''' own.
    ''' </summary>
    <Security.SecurityCritical()> Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

#End Region 'Constructeur de la classe...

#Region "Méthodes 'partagées' (Shared) pour l'accès à la source de données..."
    ''' <summary>
    ''' Shadows the base factory so callers get the concrete collection type without a cast.
    ''' </summary>
    Public Shared Shadows Function NewInstance() As CheptelAsdaCollection
      Return New CheptelAsdaCollection()
    End Function

    ''' <summary>
    ''' Wraps entities already in memory in a new collection through the base InitializeCollection;
    ''' nothing is read from the database here.
    ''' </summary>
    Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of CheptelAsda)) As CheptelAsdaCollection
      Dim cheptelAsdaCollection As CheptelAsdaCollection = NewInstance()
      cheptelAsdaCollection.InitializeCollection(queryResult)
      Return cheptelAsdaCollection
    End Function
#End Region

    ''' <summary>
    ''' The herd overloads differ only in whether a DataProcessingEventArgs handler is passed; each
    ''' throws ArgumentNullException on a null argument before any database work starts.
    ''' </summary>
    Public Shared Function Load(ByVal chept As Arsoe.Cheptel) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(chept)
      Return LoadCheptel(chept.NumeroCheptel, Nothing)
    End Function

    Public Shared Function Load(ByVal chept As Arsoe.Cheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(chept)
      Return LoadCheptel(chept.NumeroCheptel, handler)
    End Function

    Public Shared Function Load(ByVal numeroCheptel As Arsoe.IdentifiantCheptel) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(numeroCheptel)
      Return LoadCheptel(numeroCheptel, Nothing)
    End Function

    Public Shared Function Load(ByVal numeroCheptel As Arsoe.IdentifiantCheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(numeroCheptel)
      Return LoadCheptel(numeroCheptel, handler)
    End Function

    Public Shared Function Load(ByVal bOnlyActif As Boolean) As CheptelAsdaCollection
      Return LoadAll(bOnlyActif, Nothing)
    End Function

    Public Shared Function Load(ByVal bOnlyActif As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      Return LoadAll(bOnlyActif, handler)
    End Function

    Public Shared Function Load(ByVal typAsda As String, ByVal dtRech As DateOnly) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(typAsda)
      Return LoadTypeDate(typAsda, dtRech, Nothing)
    End Function

    Public Shared Function Load(ByVal typAsda As String, ByVal dtRech As DateOnly, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      ArgumentNullException.ThrowIfNull(typAsda)
      Return LoadTypeDate(typAsda, dtRech, handler)
    End Function

    ''' <summary>
    ''' Only the numeric part of the identifier (numeroCheptel.Numero) is sent to the procedure, so
    ''' the country code held by the identifier plays no part in the lookup.
    ''' </summary>
    Private Shared Function LoadCheptel(ByVal numeroCheptel As Arsoe.IdentifiantCheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      If numeroCheptel Is Nothing Then Return Nothing

      Dim cfgSql As NewLordarenDataWorker = Data.NewEdeDataWorker.NewInstance
      Dim cheptelAsdaCollection As CheptelAsdaCollection = NewInstance()
      ' The handler is attached to the collection and the worker before the query and removed by
      ' the matching disconnect after the fill, so it spans both the read and the fill.
      ConnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Dim dt As DataTable = cfgSql.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_GDS_CHEPTEL_ASDA_Cheptel", New SqlParameter("@Cheptel", numeroCheptel.Numero))
      ' A Nothing table from the worker makes the method return Nothing, which callers must tell
      ' apart from an empty collection.
      If dt Is Nothing Then
        cheptelAsdaCollection = Nothing
      Else
        ' All three loaders call Fill with the same pair of base flags (True, False) ahead of the
        ' table.
        cheptelAsdaCollection.Fill(True, False, dt)
      End If
      DisconnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Return cheptelAsdaCollection
    End Function

    ''' <summary>
    ''' Same sequence as LoadCheptel; only the procedure and its single parameter change.
    ''' </summary>
    Private Shared Function LoadAll(ByVal bOnlyActif As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      Dim cfgSql As NewLordarenDataWorker = Data.NewEdeDataWorker.NewInstance
      Dim cheptelAsdaCollection As CheptelAsdaCollection = NewInstance()
      ConnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Dim dt As DataTable = cfgSql.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_GDS_CHEPTEL_ASDA",
                                                New SqlParameter("@OnlyActif", bOnlyActif))
      If dt Is Nothing Then
        cheptelAsdaCollection = Nothing
      Else
        cheptelAsdaCollection.Fill(True, False, dt)
      End If
      DisconnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Return cheptelAsdaCollection
    End Function

    ''' <summary>
    ''' Two parameters; typAsda and dtRech both reach the procedure unchanged.
    ''' </summary>
    Private Shared Function LoadTypeDate(ByVal typAsda As String, ByVal dtRech As DateOnly, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CheptelAsdaCollection
      Dim cfgSql As NewLordarenDataWorker = Data.NewEdeDataWorker.NewInstance
      Dim cheptelAsdaCollection As CheptelAsdaCollection = NewInstance()
      ConnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Dim dt As DataTable = cfgSql.GetDataTable(handler, CommandType.StoredProcedure,
        "ede.sp_getcol_GDS_CHEPTEL_ASDA_TypeAsdaDtRech",
        New SqlParameter("@TypeAsda", typAsda),
        New SqlParameter("@DtRech", dtRech))
      If dt Is Nothing Then
        cheptelAsdaCollection = Nothing
      Else
        cheptelAsdaCollection.Fill(True, False, dt)
      End If
      DisconnectDataProcessingEvents(cheptelAsdaCollection, cfgSql, handler)
      Return cheptelAsdaCollection
    End Function
  End Class

End Namespace
