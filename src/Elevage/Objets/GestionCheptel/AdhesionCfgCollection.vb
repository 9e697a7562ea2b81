' Loads collections of AdhesionCfg records, either the full adhesion history of one herd or the
' rows returned by a procedure keyed on a closing date. Public Load overloads accept a herd, a
' herd identifier or a Date, with or without a DataProcessingEventArgs handler, and pass them to
' one of two private InternalLoad overloads chosen by parameter type. Each loader attaches the
' handler to the collection and the worker, runs the query, fills the collection from the table
' and detaches the handler. A missing table makes the loader return Nothing.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.GestionCheptel

  ''' <summary>
  ''' The constructors are private, so only the shared NewInstance and Load members create
  ''' instances.
  ''' </summary>
  <Serializable()> Public NotInheritable Class AdhesionCfgCollection : Inherits NewBaseEdeUpdatableDataEntityCollection(Of AdhesionCfg)

#Region "Constructeur de la classe..."
    Private Sub New()
      MyBase.New()
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()> Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub
#End Region 'Constructeur de la classe...

#Region "Factory Methods..."
    Public Shared Shadows Function NewInstance() As AdhesionCfgCollection
      Return New AdhesionCfgCollection()
    End Function

    ''' <summary>
    ''' Builds a collection from entities already in memory through InitializeCollection, without
    ''' querying the database.
    ''' </summary>
    Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of AdhesionCfg)) As AdhesionCfgCollection
      Dim adhesions As AdhesionCfgCollection = NewInstance()
      adhesions.InitializeCollection(queryResult)
      Return adhesions
    End Function
#End Region 'Factory Methods

#Region "Surcharges relatives au chargement depuis la source de données..."
    ''' <summary>
    ''' The herd overloads throw ArgumentNullException on a null argument; when a handler is given,
    ''' it is attached for the length of the load.
    ''' </summary>
    Public Shared Function Load(ByVal chept As Arsoe.Cheptel) As AdhesionCfgCollection
      ArgumentNullException.ThrowIfNull(chept)
      Return InternalLoad(chept.NumeroCheptel, Nothing)
    End Function

    Public Shared Function Load(ByVal chept As Arsoe.Cheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AdhesionCfgCollection
      ArgumentNullException.ThrowIfNull(chept)
      Return InternalLoad(chept.NumeroCheptel, handler)
    End Function

    Public Shared Function Load(ByVal numeroCheptel As Arsoe.IdentifiantCheptel) As AdhesionCfgCollection
      ArgumentNullException.ThrowIfNull(numeroCheptel)
      Return InternalLoad(numeroCheptel, Nothing)
    End Function

    Public Shared Function Load(ByVal numeroCheptel As Arsoe.IdentifiantCheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AdhesionCfgCollection
      ArgumentNullException.ThrowIfNull(numeroCheptel)
      Return InternalLoad(numeroCheptel, handler)
    End Function

    Public Shared Function Load(ByVal dtRechercheActif As Date) As AdhesionCfgCollection
      Return InternalLoad(dtRechercheActif, Nothing)
    End Function

    Public Shared Function Load(ByVal dtRechercheActif As Date, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AdhesionCfgCollection
      Return InternalLoad(dtRechercheActif, handler)
    End Function

    ''' <summary>
    ''' The null check is done in the public overloads; this method reads numeroCheptel.Numero
    ''' directly.
    ''' </summary>
    Private Shared Function InternalLoad(ByVal numeroCheptel As Arsoe.IdentifiantCheptel, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AdhesionCfgCollection
      Dim sqlCnx As NewLordarenDataWorker = Data.NewEdeDataWorker.NewInstance
      Dim adhesions As AdhesionCfgCollection = NewInstance()
      ConnectDataProcessingEvents(adhesions, sqlCnx, handler)
      ' Sorted by ascending DtAdhesion, oldest adhesion first, which is the reverse of the
      ' descending sort used by AdhesionCfg.Load for a single herd row.
      Dim dt As DataTable = sqlCnx.GetDataTable(handler, _
        CommandType.Text, _
        "SELECT * FROM ede.CFG_ADHESION WHERE (Cheptel=@NumCheptel) ORDER BY DtAdhesion;", _
        New SqlParameter("@NumCheptel", numeroCheptel.Numero))
      ' A Nothing table gives a Nothing result, not an empty collection.
      If dt Is Nothing Then
        adhesions = Nothing
      Else
        ' Fill here takes one base flag plus the table.
        adhesions.Fill(True, dt)
      End If
      DisconnectDataProcessingEvents(adhesions, sqlCnx, handler)
      Return adhesions
    End Function

    ''' <summary>
    ''' Same sequence as the herd loader; only the command type, the procedure and its parameter
    ''' differ.
    ''' </summary>
    Private Shared Function InternalLoad(ByVal dtRechercheActif As Date, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As AdhesionCfgCollection
      Dim sqlCnx As NewLordarenDataWorker = Data.NewEdeDataWorker.NewInstance
      Dim adhesions As AdhesionCfgCollection = NewInstance()
      ConnectDataProcessingEvents(adhesions, sqlCnx, handler)
      Dim dt As DataTable = sqlCnx.GetDataTable(handler, _
        CommandType.StoredProcedure, _
        "ede.sp_getcol_CFG_ADHESION_Actifs_By_DtCloture", _
        New SqlParameter("@DtCloture", dtRechercheActif))
      If dt Is Nothing Then
        adhesions = Nothing
      Else
        adhesions.Fill(True, dt)
      End If
      DisconnectDataProcessingEvents(adhesions, sqlCnx, handler)
      Return adhesions
    End Function
#End Region 'Surcharges relatives au chargement depuis la source...
  End Class

End Namespace
