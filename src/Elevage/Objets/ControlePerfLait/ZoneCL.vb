' Holds a ZoneCL entity, an integer key with a label, read and written through stored procedures.
' Validation refuses an empty label, and deletion is refused while the zone is in use. Beside the
' entity sits a shared dictionary keyed by zone id, built lazily. It caches every zone from
' ZoneCLCollection.Load plus an "[Pas de zone]" placeholder under key 0. GetZoneCL and
' ZoneCLExists read that cache, and a successful save drops it so the next lookup reloads it.
' ZoneCLCollection loads all zones through one stored procedure, with an optional progress handler
' wired around the query.
#Region " Option(s) "

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region " Imports "

Imports System.Runtime.Serialization
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

#End Region

Namespace Elevage.Objets.ControlePerfLait

#Region " Classe ZoneCL "

    <Serializable>
    Public NotInheritable Class ZoneCL
        Inherits NewEdeUpdatableDataEntity
        Implements ICopyable(Of ZoneCL)

#Region " Constructeur(s) "

        Public Sub New()
            Call MyBase.New()
        End Sub

        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            Call MyBase.New(dRow, rowPosition)
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.New(info, context)
        End Sub

#End Region

#Region " Serialisation "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Only the label is written after the base data. InternalDeserializeOwnedData must read
        ''' back in the same order, so a new field has to be added at the same position in both
        ''' methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            Call MyBase.InternalSerializeOwnedData(writer, context)
            Call writer.WriteOptimized(_Libelle)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            Call MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _Libelle = .ReadOptimizedString()
            End With
        End Sub

#End Region

#Region " ICopyable Members "

        ''' <summary>
        ''' DirectCast needs CopyCore to return a ZoneCL; any other type raises
        ''' InvalidCastException.
        ''' </summary>
        Public Shadows Function Copy() As ZoneCL Implements ICopyable(Of ZoneCL).Copy
            Return DirectCast(MyBase.CopyCore(), ZoneCL)
        End Function

#End Region

#Region " Base données "

        ''' <summary>
        ''' Re-reads the row for the current key through ReadData, the same procedure that Load
        ''' uses.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdZoneCL)
            End Get
        End Property

        ''' <summary>
        ''' The row must carry IdZoneCL as an integer and Libelle. A DBNull label becomes an empty
        ''' string through ToString, while a DBNull id makes the CType conversion throw.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            Call Me.SetObjectDatabasePrimaryKeyValue(CType(dRow("IdZoneCL"), Integer))
            _Libelle = dRow("Libelle").ToString
        End Sub

        ''' <summary>
        ''' Enregistre la zone (mode "I", "U" ou "D") ; le cache des zones est relu ensuite.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
            paramMODE.Value = FillParameter(mode)
            Dim paramId As New SqlParameter("@IdZoneCL", SqlDbType.Int)
            paramId.Value = FillParameter(IdZoneCL)
            Dim paramLibelle As New SqlParameter("@Libelle", SqlDbType.VarChar, 50)
            paramLibelle.Value = FillParameter(Libelle)

            Dim QryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_CL_ZONES", paramMODE, paramId, paramLibelle)
            ' The shared cache is dropped only when the procedure succeeds; a failed save leaves
            ' the cached zones as they were.
            If QryResult.Success Then Call ResetDictionary()
            ' The query result goes to ProcessEntityWithUpdateResults whatever its outcome, and
            ' that call decides the returned Boolean.
            Return ProcessEntityWithUpdateResults(QryResult)
        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            Call MyBase.OnValidating(e)
            ' IsNullOrEmpty lets a label made only of spaces pass.
            If String.IsNullOrEmpty(Libelle) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libelle pour la zone est obligatoire !")
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' The usage check comes first. When it finds agents attached, a critical message is shown
        ''' and False is returned without reaching the base Delete.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            If Me.EstUtilise
                Call UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "La zone CL '{0} - {1}' ne peut être supprimée car des agents sont rattachés à cette zone !", IdZoneCL, Libelle)
                Return False
            Else
                Return MyBase.Delete()
            End If
        End Function

#End Region

#Region " Identité MDM "

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return IdZoneCL.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Zone CL"
            End Get
        End Property

#End Region

#Region " Propriétés "

        ''' <summary>
        ''' There is no setter; the key is set from the IdZoneCL column in FillEntityFromDataRow.
        ''' </summary>
        Public ReadOnly Property IdZoneCL As Integer
            Get
                Return CInt(Me.DatabasePrimaryKeyValue)
            End Get
        End Property

        Private _Libelle As String
        Public Property Libelle As String
            Get
                Return _Libelle
            End Get
            Set(ByVal value As String)
                ' Assigning the same value raises no change notifications.
                If Not Object.Equals(_Libelle, value) Then
                    Call Me.OnPropertyChanging("Libelle")
                    _Libelle = value
                    Call Me.OnPropertyChanged("Libelle")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nothing is cached here: each read runs sp_getused_CL_ZONES again.
        ''' </summary>
        Public ReadOnly Property EstUtilise As Boolean
            Get
			    Return IsUsed(Me)
		    End Get
		End Property
        
        
#End Region

#Region " Méthodes d'accès au données "		

        Private Shared Function ReadData(id As Integer) As DataRow
            Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                       "ede.sp_get_CL_ZONES",
                                                       New SqlParameter("@IdZoneCL", id))
        End Function

        ''' <summary>
        ''' Any count above 0 from the procedure means the zone is in use.
        ''' </summary>
        Private Shared Function IsUsed(ByVal z As ZoneCL) As Boolean
            ArgumentNullException.ThrowIfNull(z, NameOf(z))
            Return CInt(NewEdeDataWorker.NewInstance().ExecuteScalar(CommandType.StoredProcedure,
                                                       "ede.sp_getused_CL_ZONES",
                                                       New SqlParameter("@IdZoneCL", z.IdZoneCL))) > 0
		end function
		
        ''' <summary>
        ''' Reads the row by id and builds the entity from it with row position 1.
        ''' </summary>
        Public Shared Function Load(ByVal id As Integer) As ZoneCL
            Return new ZoneCL(ReadData(id), 1)
		end function

#End Region

#Region " Méthodes d'accès aux données via serviceAgent en cache "
	
        <Serializable>
        Private NotInheritable Class ZoneCLDictionary
            Inherits Dictionary(Of Integer, ZoneCL)

#Region " Constructeur(s) "

            Private Sub New()
                Call MyBase.New()
            End Sub

            ''' <summary>
            ''' Add raises ArgumentException on a repeated id, so the sequence must hold each
            ''' IdZoneCL once.
            ''' </summary>
            Public Sub New(ByVal queryResult As IEnumerable(Of ZoneCL))
                Call MyBase.New()
                For Each item As ZoneCL In queryResult
                    Call Me.Add(item.IdZoneCL, item)
                Next 
            End Sub

            Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                Call MyBase.New(info, context)
            End Sub

#End Region

#Region " Serialisation "

            <Security.SecurityCritical()>
            Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                Call MyBase.GetObjectData(info, context)
            End Sub

#End Region

#Region " Méthodes d'accès aux données "
		
            Public Shared Function Load() As ZoneCLDictionary
                ' The placeholder is added after all loaded zones and is stored under key 0
                ' whatever its own IdZoneCL is. A loaded zone with id 0 would therefore make this
                ' Add throw.
                Return New ZoneCLDictionary(ZoneCLCollection.Load()) From {{0, ZoneCL.EmptyZone}}
            End Function

#End Region

        End Class

        ''' <summary>
        ''' One cache for the whole process, shared by every caller; Nothing means it is not loaded
        ''' yet. It is read and replaced without a lock.
        ''' </summary>
        Private Shared _DicZoneCL As ZoneCLDictionary
        Private Shared ReadOnly Property Dictionary As ZoneCLDictionary
            Get
                '   Charge le dictionnaire si nécessaire
                If _DicZoneCL Is Nothing Then
                    _DicZoneCL = ZoneCLDictionary.Load()
                End If
                Return _DicZoneCL
            End Get
        End Property

        ''' <summary>
        ''' An unknown id returns Nothing rather than throwing. Id 0 returns the placeholder, so
        ''' GetZoneCL(0) gives a zone labelled "[Pas de zone]".
        ''' </summary>
        Public Shared Function GetZoneCL(ByVal idZone As Integer) As ZoneCL
            If Not Dictionary.ContainsKey(idZone) Then
                Return Nothing
            End If
            Return Dictionary.Item(idZone)
        End Function

        ''' <summary>
        ''' Returns True for 0 as well, because the placeholder is always present in a loaded cache.
        ''' </summary>
        Public Shared Function ZoneCLExists(ByVal idZone As Integer) As Boolean
            Return Dictionary.ContainsKey(idZone)
        End Function

        ''' <summary>
        ''' Called from InternalSaveEntityToDatabase after a successful save; the next Dictionary
        ''' read reloads every zone from the database.
        ''' </summary>
        Private Shared Sub ResetDictionary()
            _DicZoneCL = Nothing
        End Sub

#End Region

#Region " Méthodes complémentaires "
	
        ''' <summary>
        ''' Each read builds a new instance, so two reads never return the same object; only the
        ''' instance stored in the cache is shared.
        ''' </summary>
        Public Shared ReadOnly Property EmptyZone As ZoneCL
            Get
                Return new ZoneCL With {
                    .Libelle = "[Pas de zone]"
                }
            End Get
        End Property

#End Region

    End Class

#End Region

#Region " Collection ZoneCL "

    <Serializable>
    Public NotInheritable Class ZoneCLCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of ZoneCL)

#Region " Constructeur(s) "

        Private Sub New()
            Call MyBase.New()
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.New(info, context)
        End Sub

#End Region

#Region " Serialisation "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Méthodes d'accès aux données "

        Public Shared Function NewInstance() As ZoneCLCollection
            Return New ZoneCLCollection()
        End Function

        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of ZoneCL)) As ZoneCLCollection
            Dim x As ZoneCLCollection = ZoneCLCollection.NewInstance()
            Call x.InitializeCollection(queryResult)
            Return x
        End Function
        
        Public Shared Function Load() As ZoneCLCollection
            Return ZoneCLCollection.InternalLoad(Nothing)
        End Function

        Public Shared Function Load(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ZoneCLCollection
            Return ZoneCLCollection.InternalLoad(handler)
        End Function

        ''' <summary>
        ''' A query that returns no table yields Nothing instead of an empty collection.
        ''' ZoneCLDictionary.Load then enumerates that result directly.
        ''' </summary>
        Private Shared Function InternalLoad(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ZoneCLCollection

            Dim x As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim c As ZoneCLCollection = ZoneCLCollection.NewInstance()
            Call BaseDataEntityCollection(Of ZoneCL).ConnectDataProcessingEvents(c, x, handler)
            Dim t As DataTable = x.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_CL_ZONES_All")
            If t Is Nothing Then
                c = Nothing
            Else
                Call c.Fill(True, t)
            End If
            Call BaseDataEntityCollection(Of ZoneCL).DisconnectDataProcessingEvents(c, x, handler)

            Return c
        End Function

#End Region

#Region " Méthodes complémentaires "

#End Region

    End Class

#End Region

End Namespace
