' Loads lists of agent-to-zone assignments (AgentZoneCL) from stored procedures, either all of
' them or only those of one ZoneCL. Each public Load overload forwards to a private InternalLoad
' that creates a data worker and an empty collection, attaches the optional handler, runs the
' query, fills the collection from the returned DataTable and detaches the handler. When the
' worker returns no table, the caller gets Nothing instead of an empty collection. Both
' constructors are private, so instances come only from the shared NewInstance factories.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.ControlePerfLait

#Region " Collection fortement typée associée "

  ''' <summary>
  ''' Liste fortement typée d'objets de type 'AgentZoneCL'.
  ''' </summary>
  ''' 
  <Serializable()>
  Public NotInheritable Class AgentZoneCLCollection

    Inherits NewBaseEdeUpdatableDataEntityCollection(Of AgentZoneCL)

#Region " Constructeurs d'instance "

    ''' <summary>
    ''' Constructeur par défaut
    ''' </summary>
    ''' 
    Private Sub New()

      MyBase.New()

    End Sub ' New

#End Region

#Region " Serialization Code "

#Region " Constructeur "

    ''' <summary>
    ''' Constructeur de recopie depuis un flux de sérialisation
    ''' </summary>
    ''' 
    Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

      ' Used by the runtime serializer to rebuild a collection from a SerializationInfo; all state
      ' is held by the base class.
      MyBase.New(info, context)

    End Sub

#End Region

#Region " Interface ISerializable "

    ''' <summary>
    ''' Sauvegarde des données de l'objet dans le SerializationInfo fourni
    ''' </summary>
    ''' 
    <System.Security.SecurityCritical>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, _
                                       ByVal context As Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)

    End Sub

#End Region

#End Region

#Region " Shared Factory Methods "

    ''' <summary>
    ''' Crée une nouvelle instance de la collection
    ''' </summary>
    ''' 
    Public Shared Function NewInstance() As AgentZoneCLCollection

      Return New AgentZoneCLCollection

    End Function

    ''' <summary>
    ''' Crée et alimente une nouvelle instance de la collection à partir d'éléments existants de type AgentZoneCL
    ''' </summary>
    ''' 
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of AgentZoneCL)) As AgentZoneCLCollection

      Dim myTemporaryCollection As AgentZoneCLCollection = NewInstance()
      ' The collection is created empty and then populated from the enumerable, so its items come
      ' from queryResult and not from the database.
      myTemporaryCollection.InitializeCollection(queryResult)

      Return myTemporaryCollection

    End Function

#End Region

#Region " Shared DataSource-related methods "

    ''' <summary>
    ''' Alimente une nouvelle collection à partir de la source de données par défaut
    ''' </summary>
    ''' 
    Public Shared Function Load() As AgentZoneCLCollection

      ' No handler is passed, so the worker runs the query without any subscriber from the caller.
      Return InternalLoad(Nothing)

    End Function

    Public Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AgentZoneCLCollection

      Return InternalLoad(handler)

    End Function

    Public Shared Function Load(ByVal zone As ZoneCL) As AgentZoneCLCollection

      Return InternalLoad(zone, Nothing)

    End Function

    Public Shared Function Load(ByVal zone As ZoneCL, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AgentZoneCLCollection

      Return InternalLoad(zone, handler)

    End Function


    ''' <summary>
    ''' Shadows hides any base-class member named InternalLoad, so calls inside this class reach
    ''' this version. It reads every assignment, with no filter parameter.
    ''' </summary>
    Private Shared Shadows Function InternalLoad(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AgentZoneCLCollection

      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As AgentZoneCLCollection = NewInstance()
      ' The handler is connected to the collection and the worker before the query, so it is
      ' attached while GetDataTable and Fill run. The matching Disconnect call after the query
      ' detaches it.
      ConnectDataProcessingEvents(result, db, handler)
      Dim dt As DataTable = db.GetDataTable(handler, _
              CommandType.StoredProcedure, "ede.sp_getcol_CL_AGTS_ZONES_All")

      ' A missing table is returned as Nothing, so callers must test for Nothing before
      ' enumerating the result.
      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result

    End Function

    Private Shared Shadows Function InternalLoad(ByVal zone As ZoneCL, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AgentZoneCLCollection

      ' The zone is checked here, not in the public overloads, so both Load(zone) variants throw
      ' ArgumentNullException before any data access.
      ArgumentNullException.ThrowIfNull(zone, NameOf(zone))

      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As AgentZoneCLCollection = NewInstance()
      ConnectDataProcessingEvents(result, db, handler)
      ' Only the zone's identifier is sent, as @CdZone; no other part of the ZoneCL object reaches
      ' the query.
      Dim dt As DataTable = db.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_CL_AGTS_ZONES_Zone", New SqlParameter("@CdZone", zone.IdZoneCL))

      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result

    End Function

#End Region

  End Class

#End Region

End Namespace
