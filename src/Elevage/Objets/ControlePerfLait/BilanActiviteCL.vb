' Holds one activity summary per controller, month and activity type (BilanActiviteCL), plus a
' strongly typed list of such summaries. An entity is filled from a DataRow returned by a stats
' stored procedure: controller number, activity type, total minutes, activity count, year and
' month, and update date. The sector is resolved while the row is read, using a number derived
' from the controller string, and the zone is looked up lazily on first access. The fast
' serializer writes and reads the fields in one fixed order. The collection's Load overloads
' filter by year, by year-month text, by controller, or by a controller combined with either; each
' overload calls its own stored procedure and returns Nothing when no table comes back.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel
Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient


Namespace Elevage.Objets.ControlePerfLait

  <Serializable()>
  Public NotInheritable Class BilanActiviteCL
    Inherits DataEntity
    Implements GallaTor.Objets.Core.ICopyable(Of BilanActiviteCL)

#Region " Constructeurs d'instance "

    ''' <summary>
    ''' Création d'une nouvelle instance à partir d'un DataRow 
    ''' </summary>
    ''' 
    Private Sub New(dRow As DataRow, rowPosition As Integer)
      ' Private, so outside code gets entities through Load or through the collection, not by
      ' direct construction.
      MyBase.New(dRow, rowPosition)
    End Sub

#End Region

#Region " Constructeurs de recopie Serializable "

    ''' <summary>
    ''' Called by the runtime serializer; the base class restores the state.
    ''' </summary>
    Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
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

#Region " Attributs privés "

    ''' <summary>
    ''' Raw controller string from the row; NumeroSecteur derives the sector number from it.
    ''' </summary>
    Private _Controleur As String
    Private _TypeActivite As String
    ''' <summary>
    ''' Total duration, built from the TotalMinutes column.
    ''' </summary>
    Private _DureeActivites As DureeActiviteCL
    Private _NbActivites As Short

    ''' <summary>
    ''' Year and month of the summary; AnneeMois, Annee, NumeroMois and the entity identity all read
    ''' it.
    ''' </summary>
    Private _Mois As Mois
    Private _DMAJ As Date

    ''' <summary>
    ''' Set during fill only when a sector exists for NumeroSecteur, otherwise Nothing. In that case
    ''' NomControleur and NomControleurComplet return empty strings.
    ''' </summary>
    Private _Secteur As Secteur
    ''' <summary>
    ''' Not filled from the row. The Zone property resolves it on demand, and it is serialized, so a
    ''' resolved zone is kept across a round trip.
    ''' </summary>
    Private _Zone As ZoneCL

#End Region

#Region " Méthodes protégées "

#Region " Sérialisation dans un flux "

    ''' <summary>
    ''' Sauvegarde des données dans un flux de sérialisation
    ''' </summary>
    ''' 
    Protected Overloads Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter,
                                                                 context As Object)
      ' The writer is checked before the base class writes its own data, so a null writer fails
      ' before anything is written.
      System.ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

      MyBase.InternalSerializeOwnedData(writer, context)

      ' This write order must match the read order in InternalDeserializeOwnedData exactly.
      ' Adding, removing or reordering a field on one side only shifts every later value onto the
      ' wrong field.
      writer.WriteOptimized(Me._Controleur)
      writer.WriteOptimized(Me._TypeActivite)
      writer.WriteObject(Me._DureeActivites)
      writer.WriteOptimized(Me._NbActivites)

      writer.WriteObject(Me._Mois)
      writer.WriteOptimized(Me._DMAJ)

      writer.WriteObject(Me._Secteur)
      writer.WriteObject(Me._Zone)

    End Sub

    ''' <summary>
    ''' Chargement et interprétation des données stockées dans un flux de sérialisation
    ''' </summary>
    ''' 
    Protected Overloads Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader,
                                                                   context As Object)
      System.ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        ' Reads mirror the writes one for one, starting after the base data, which was written
        ' first.
        Me._Controleur = .ReadOptimizedString
        Me._TypeActivite = .ReadOptimizedString
        ' ReadObject returns Object, so reference-typed fields are cast back with CType to their
        ' declared types.
        Me._DureeActivites = CType(.ReadObject(), DureeActiviteCL)
        Me._NbActivites = .ReadOptimizedInt16

        Me._Mois = CType(.ReadObject(), Mois)
        Me._DMAJ = .ReadOptimizedDateTime

        Me._Secteur = CType(.ReadObject(), Secteur)
        Me._Zone = CType(.ReadObject(), ZoneCL)
      End With

    End Sub

#End Region

#End Region

#Region " Interfaces publiques "

#Region " ICopyable Interface "

    Public Shadows Function Copy() As BilanActiviteCL Implements ICopyable(Of BilanActiviteCL).Copy
      ' Shadows hides the base Copy, so callers get a BilanActiviteCL with no cast of their own.
      ' The copy itself is built by the base CopyCore.
      Return DirectCast(MyBase.CopyCore, BilanActiviteCL)
    End Function

#End Region

#Region " Interface IDataEntity "

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The identity joins the controller, the month text and the activity type. For example,
        ' controller "12345" and type "T" give "12345-", then the month's ToString, then ":T".
        Return "{0}-{1}:{2}".ToFormatInvariant(Me._Controleur, Me._Mois.ToString, Me._TypeActivite)
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Bilan d'activité CL"
      End Get
    End Property


    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      System.ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
      ' _Controleur must be assigned before the sector lookup at the end of this method, because
      ' NumeroSecteur reads it. A DBNull column becomes an empty string through ToString.
      Me._Controleur = dRow("Controleur").ToString
      Me._TypeActivite = dRow("TypeActivite").ToString
      ' CInt, CShort and CDate throw InvalidCastException if TotalMinutes, NbActivites or DMAJ
      ' holds DBNull.
      Me._DureeActivites = New DureeActiviteCL(CInt(dRow("TotalMinutes")))
      Me._NbActivites = CShort(dRow("NbActivites"))
      ' The Mois value is built from the text of both the Annee and Mois columns.
      Me._Mois = New Mois(dRow("Annee").ToString, dRow("Mois").ToString)
      Me._DMAJ = CDate(dRow("DMAJ"))

      ' SecteurExists is tested first, and GetSecteur is only called when it returns True;
      ' otherwise the sector stays Nothing.
      Me._Secteur = If(Secteur.SecteurExists(Me.NumeroSecteur), Secteur.GetSecteur(Me.NumeroSecteur), Nothing)
    End Sub

    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' Rereads the row with the same key that Load uses: the sector, the month text and the
        ' activity type.
        Return ReadData(Me.Secteur, Me.AnneeMois, Me.TypeActivite)
      End Get
    End Property

#End Region

#End Region

#Region " Propriétés publiques "

    Public ReadOnly Property NumeroControleur As String
      Get
        Return Me._Controleur
      End Get
    End Property

    ''' <summary>
    ''' Numéro du secteur
    ''' </summary>
    ''' 
    Public ReadOnly Property NumeroSecteur As String
      Get
        ' Select Case True takes the first case that is true, so the empty check runs first and
        ' protects the Length tests. For example, "345" returns "345", "12345" returns
        ' Substring(2, 3) = "345", and "1234" returns an empty string.
        Select Case True
          Case String.IsNullOrEmpty(Me._Controleur)
            Return String.Empty
          Case Me._Controleur.Length = 3
            Return Me._Controleur
          Case Me._Controleur.Length <> 5
            Return String.Empty
          Case Else
            Return Me._Controleur.Substring(2, 3)
        End Select
      End Get
    End Property

    Public ReadOnly Property Secteur As Secteur
      Get
        Return Me._Secteur
      End Get
    End Property

    Public ReadOnly Property NomControleur As String
      Get
        ' Without a resolved sector, the name is an empty string and no exception is thrown.
        If Me._Secteur IsNot Nothing Then
          Return Me._Secteur.NomControleur
        End If

        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property NomControleurComplet As String
      Get
        If Me._Secteur IsNot Nothing Then
          Return Me.Secteur.NomControleurComplet
        End If

        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property Zone As ZoneCL
      Get
        ' Runs the lookup when no zone is cached or the cached zone has identifier 0. An agent
        ' assignment is loaded by NumeroSecteur, and ZoneCL.EmptyZone is used if none is found.
        ' The result is stored in _Zone, so later reads skip the lookup unless the stored zone
        ' still has identifier 0; in that case the lookup runs again on each access.
        If (Me._Zone Is Nothing) OrElse (Me._Zone.IdZoneCL = 0) Then
          Dim agentZone As AgentZoneCL = AgentZoneCL.Load(Me.NumeroSecteur)
          Me._Zone = If(agentZone Is Nothing, ZoneCL.EmptyZone, agentZone.Zone)
        End If
        Return Me._Zone
      End Get
    End Property

    Public ReadOnly Property ZoneLibelle As String
      Get
        ' Reading this property can trigger the lazy zone lookup in Zone.
        Return Me.Zone.Libelle
      End Get
    End Property

    Public ReadOnly Property AnneeMois As String
      Get
        Return Me._Mois.ToString
      End Get
    End Property

    Public ReadOnly Property TypeActivite As String
      Get
        Return Me._TypeActivite
      End Get
    End Property

    Public ReadOnly Property DureeActivite As DureeActiviteCL
      Get
        Return Me._DureeActivites
      End Get
    End Property

    Public ReadOnly Property Heures As Integer
      Get
        ' Returns 0 instead of throwing when no duration was set; Minutes and LibelleDuree follow
        ' the same pattern with 0 and an empty string.
        If Me._DureeActivites IsNot Nothing Then
          Return Me._DureeActivites.TotalHeures
        End If
        Return 0
      End Get
    End Property

    Public ReadOnly Property Minutes As Integer
      Get
        If Me._DureeActivites IsNot Nothing Then
          Return Me._DureeActivites.Minutes
        End If
        Return 0
      End Get
    End Property

    Public ReadOnly Property LibelleDuree As String
      Get
        If Me._DureeActivites IsNot Nothing Then
          Return Me._DureeActivites.LibelleDuree
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property NombreActivites As Short
      Get
        Return Me._NbActivites
      End Get
    End Property

    Public ReadOnly Property Annee As GallaTor.Objets.References.Annee
      Get
        Return Me._Mois.Annee
      End Get
    End Property

    Public ReadOnly Property Mois As GallaTor.Objets.References.Mois
      Get
        Return Me._Mois
      End Get
    End Property

    Public ReadOnly Property NumeroMois As GallaTor.Objets.References.NomMois
      Get
        Return Me._Mois.NumeroMois
      End Get
    End Property

    Public ReadOnly Property DateMaj As Date
      Get
        Return Me._DMAJ
      End Get
    End Property

#End Region

#Region " Internal Data Access "

    Private Shared Function ReadData(controleur As Secteur, anneeMois As String, typeActivite As String) As DataRow

      ' Fetches a single row keyed by the controller number, the year-month text and the activity
      ' type. The controleur argument is dereferenced here; Load checks it for Nothing, and
      ' ReloadDataRow passes the entity's own Secteur.
      Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "stats.sp_get_CL_BILAN_ACTIVITE",
                New SqlParameter("@Controleur", controleur.NumeroControleur),
                New SqlParameter("@AnneeMois", anneeMois),
                New SqlParameter("@TypeActivite", typeActivite))

    End Function

#End Region ' Internal Data Access


#Region " Shared Factory Methods "

    Public Shared Function Load(controleur As Secteur, anneeMois As String, typeActivite As String) As BilanActiviteCL
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))

      Dim dr As DataRow = ReadData(controleur, anneeMois, typeActivite)

      ' A missing row gives Nothing instead of an exception. When a row is found, it is wrapped
      ' with row position 1.
      If dr IsNot Nothing Then
        Return New BilanActiviteCL(dr, 1)
      Else
        Return Nothing
      End If
    End Function

#End Region ' Shared Factory Methods

  End Class

  ''' <summary>
  ''' Liste fortement typée d'objets de type 'BilanActiviteCL'.
  ''' </summary>
  ''' 
  <Serializable()>
  Public NotInheritable Class BilanActiviteCLCollection

    Inherits BaseDataEntityCollection(Of BilanActiviteCL)

#Region " Constructeurs d'instance "

    ''' <summary>
    ''' Constructeur par défaut
    ''' </summary>
    ''' 
    Private Sub New()
      ' Private, so lists are created only through NewInstance or Load.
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
    Public Shared Function NewInstance() As BilanActiviteCLCollection

      Return New BilanActiviteCLCollection

    End Function

    ''' <summary>
    ''' Crée et alimente une nouvelle instance de la collection à partir d'éléments existants de type BilanActiviteCL
    ''' </summary>
    ''' 
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BilanActiviteCL)) As BilanActiviteCLCollection

      Dim myTemporaryCollection As BilanActiviteCLCollection = NewInstance()
      ' Populated from the given entities and not from the database.
      myTemporaryCollection.InitializeCollection(queryResult)

      Return myTemporaryCollection

    End Function

#End Region

#Region " Shared DataSource-related methods "

    Public Shared Function Load(an As GallaTor.Objets.References.Annee) As BilanActiviteCLCollection
      ' The year is checked here because InternalLoad reads an.AnneeNumber without a check.
      ArgumentNullException.ThrowIfNull(an, NameOf(an))
      Return InternalLoad(an, Nothing)
    End Function

    Public Shared Function Load(an As GallaTor.Objets.References.Annee, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(an, NameOf(an))
      Return InternalLoad(an, handler)
    End Function

    Public Shared Function Load(anneeMois As String) As BilanActiviteCLCollection
      ' The year-month string goes to the stored procedure unchanged; no check is done on it here.
      Return InternalLoad(anneeMois, Nothing)
    End Function

    Public Shared Function Load(anneeMois As String, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Return InternalLoad(anneeMois, handler)
    End Function

    Public Shared Function Load(controleur As Secteur) As BilanActiviteCLCollection
      ' Each controller-based overload checks its arguments before InternalLoad reads
      ' controleur.NumeroControleur.
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      Return InternalLoad(controleur, Nothing)
    End Function

    Public Shared Function Load(controleur As Secteur, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      Return InternalLoad(controleur, handler)
    End Function

    Public Shared Function Load(controleur As Secteur, an As GallaTor.Objets.References.Annee) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      ArgumentNullException.ThrowIfNull(an, NameOf(an))
      Return InternalLoad(controleur, an, Nothing)
    End Function

    Public Shared Function Load(controleur As Secteur, an As GallaTor.Objets.References.Annee, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      ArgumentNullException.ThrowIfNull(an, NameOf(an))
      Return InternalLoad(controleur, an, handler)
    End Function

    Public Shared Function Load(controleur As Secteur, anneeMois As String) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      Return InternalLoad(controleur, anneeMois, Nothing)
    End Function

    Public Shared Function Load(controleur As Secteur, anneeMois As String, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      ArgumentNullException.ThrowIfNull(controleur, NameOf(controleur))
      Return InternalLoad(controleur, anneeMois, handler)
    End Function

    ''' <summary>
    ''' Shadows hides the base member of the same name. This overload filters by year number, and
    ''' each InternalLoad below follows the same steps with its own procedure and parameters.
    ''' </summary>
    Private Shared Shadows Function InternalLoad(an As GallaTor.Objets.References.Annee, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As BilanActiviteCLCollection = NewInstance()
      ' The handler is connected before the query and disconnected after Fill, so it is attached
      ' for the whole load.
      ConnectDataProcessingEvents(result, db, handler)

      Dim dt As DataTable = db.GetDataTable(handler,
                                            CommandType.StoredProcedure,
                                            "stats.sp_getcol_CL_BILAN_ACTIVITE_Annee",
                                            New SqlParameter("@Annee", an.AnneeNumber))
      ' No table means the result is Nothing, not an empty collection; every overload below
      ' behaves the same way.
      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result
    End Function

    Private Shared Shadows Function InternalLoad(anneeMois As String, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As BilanActiviteCLCollection = NewInstance()
      ConnectDataProcessingEvents(result, db, handler)

      ' The year-month text is sent as @AnneeMois for all controllers.
      Dim dt As DataTable = db.GetDataTable(handler,
                                            CommandType.StoredProcedure,
                                            "stats.sp_getcol_CL_BILAN_ACTIVITE_AnneeMois",
                                            New SqlParameter("@AnneeMois", anneeMois))
      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result
    End Function

    Private Shared Shadows Function InternalLoad(controleur As Secteur, handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As BilanActiviteCLCollection = NewInstance()
      ConnectDataProcessingEvents(result, db, handler)

      ' Only the sector's NumeroControleur is sent; the rest of the Secteur object does not reach
      ' the query.
      Dim dt As DataTable = db.GetDataTable(handler,
                                            CommandType.StoredProcedure,
                                            "stats.sp_getcol_CL_BILAN_ACTIVITE_Controleur",
                                            New SqlParameter("@Controleur", controleur.NumeroControleur))
      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result
    End Function

    Private Shared Shadows Function InternalLoad(controleur As Secteur,
                                                 an As GallaTor.Objets.References.Annee,
                                                 handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As BilanActiviteCLCollection = NewInstance()
      ConnectDataProcessingEvents(result, db, handler)

      ' The controller and the year number are sent together, so rows must match both.
      Dim dt As DataTable = db.GetDataTable(handler,
                                            CommandType.StoredProcedure,
                                            "stats.sp_getcol_CL_BILAN_ACTIVITE_ControleurAnnee",
                                            New SqlParameter("@Controleur", controleur.NumeroControleur),
                                            New SqlParameter("@Annee", an.AnneeNumber))
      If dt Is Nothing Then
        result = Nothing
      Else
        result.Fill(dataTable:=dt)
      End If

      DisconnectDataProcessingEvents(result, db, handler)

      Return result
    End Function

    Private Shared Shadows Function InternalLoad(controleur As Secteur,
                                        anneeMois As String,
                                        handler As EventHandler(Of DataProcessingEventArgs)) As BilanActiviteCLCollection
      Dim db As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim result As BilanActiviteCLCollection = NewInstance()
      ConnectDataProcessingEvents(result, db, handler)

      ' The controller and the year-month text are combined, which narrows the result to one
      ' controller for one month.
      Dim dt As DataTable = db.GetDataTable(handler,
                                            CommandType.StoredProcedure,
                                            "stats.sp_getcol_CL_BILAN_ACTIVITE_ControleurAnneeMois",
                                            New SqlParameter("@Controleur", controleur.NumeroControleur),
                                            New SqlParameter("@AnneeMois", anneeMois))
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

End Namespace
