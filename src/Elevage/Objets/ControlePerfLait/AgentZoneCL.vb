Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.ControlePerfLait

  ''' <summary>
  ''' Rattachement d'un secteur (agent CL) à une zone CL.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class AgentZoneCL
    Inherits NewEdeUpdatableDataEntity

#Region " Constructeurs "

    ''' <summary>
    ''' This constructor is private, so instances come only from Load or from deserialization. Load
    ''' always passes 1 as rowPosition.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' This deserialization constructor is needed because the class is marked Serializable.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

#End Region

#Region " Sérialisation "

    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
      MyBase.InternalSerializeOwnedData(writer, context)
      ' This value is written with WriteOptimized and read back with ReadOptimizedInt32. Adding a
      ' field on one side without the other would read the stream out of step.
      writer.WriteOptimized(_CdZone)
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      MyBase.InternalDeserializeOwnedData(reader, context)
      _CdZone = reader.ReadOptimizedInt32()
    End Sub

#End Region

#Region " Base données "

    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
      Get
        ' A reload queries again by the stored sector number, so it refreshes the zone attached to
        ' the same sector.
        Return ReadData(NumeroSecteur)
      End Get
    End Property

    ''' <summary>
    ''' La clé est le numéro de secteur : un secteur n'est rattaché qu'à une zone.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
      ' The sector string becomes the primary key, which NumeroSecteur and IdentiteEntiteMetier
      ' read back with CStr.
      Me.SetObjectDatabasePrimaryKeyValue(dRow("Secteur").ToString)
      ' CInt throws on DBNull, so every row read here must carry a zone code.
      _CdZone = CInt(dRow("CdZone"))
    End Sub

    Private Shared Function ReadData(ByVal numeroSecteur As String) As DataRow
      Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CL_AGTS_ZONES_Secteur",
                                                       New SqlParameter("@Secteur", numeroSecteur))
    End Function

    ''' <summary>
    ''' Rattachement du secteur, ou Nothing quand le secteur n'est rattaché à aucune zone.
    ''' </summary>
    Public Shared Function Load(ByVal numeroSecteur As String) As AgentZoneCL
      Dim dRow As DataRow = ReadData(numeroSecteur)
      If dRow Is Nothing Then Return Nothing
      Return New AgentZoneCL(dRow, 1)
    End Function

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        Return NumeroSecteur
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Agent zone CL"
      End Get
    End Property

    Public ReadOnly Property NumeroSecteur As String
      Get
        Return CStr(Me.DatabasePrimaryKeyValue)
      End Get
    End Property

    ''' <summary>
    ''' Only the zone id is kept here. The Zone property resolves the ZoneCL object on each read.
    ''' </summary>
    Private _CdZone As Integer
    Public ReadOnly Property IdZoneCL As Integer
      Get
        Return _CdZone
      End Get
    End Property

    ''' <summary>
    ''' La zone, lue dans le cache des zones CL.
    ''' </summary>
    Public ReadOnly Property Zone As ZoneCL
      Get
        ' The lookup goes through ZoneCL's shared cache. An id missing from the cache gives
        ' Nothing, and id 0 gives a new "[Pas de zone]" placeholder. A zone saved since the cache
        ' was loaded appears only after the cache is reset.
        Return ZoneCL.GetZoneCL(_CdZone)
      End Get
    End Property

#End Region

  End Class

End Namespace
