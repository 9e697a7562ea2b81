' Persists a per-day working time that is valid over a date range. Rows are read from stored
' procedures, by identifier or by a search date, and FillEntityFromDataRow turns them into fields,
' with the duration held in minutes. Saving goes through one action procedure whose mode character
' selects the operation. Before that, OnValidating checks the duration and the dates and uses
' EstChevauchement to rule out overlap with other periods. The fast serializer handles the four
' fields in one fixed order, and setters raise change notifications only on a real change.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports System.Data
Imports System.Runtime.Serialization
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data.SqlServer
Imports Lordaren.Data
Namespace Elevage.Objets.ControlePerfLait
<Serializable()> _
Public NotInheritable Class RefTpsTravailJour
    Inherits NewEdeUpdatableDataEntity
    Implements ICopyable(Of RefTpsTravailJour)

#Region " Attributs "
    Private _DtDebutValidite As Date
    ''' <summary>
    ''' Date.MinValue here stands for an open-ended period. A null column loads as MinValue, and
    ''' validation then skips the end-before-start check.
    ''' </summary>
    Private _DtFinValidite As Date
    Private _TpsTravailJour As Duree
    Private _Commentaire As String
#End Region

#Region " Constructeur "

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Private, so rows reach this constructor only through Load and InternalLoad, which both pass
    ''' row position 1.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        MyBase.New(dRow, rowPosition)
    End Sub

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#End Region

#Region " Methodes "

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Fields are written after the base data in the order start date, end date, duration, comment,
    ''' and InternalDeserializeOwnedData reads them in the same order.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        MyBase.InternalSerializeOwnedData(writer, context)
        With writer
            .WriteOptimized(Me._DtDebutValidite)
            .WriteOptimized(Me._DtFinValidite)
            .WriteObject(Me._TpsTravailJour)
            .WriteOptimized(Me._Commentaire)
        End With
    End Sub

    ''' <summary>
    ''' Must stay in step with InternalSerializeOwnedData. The duration is read back as a Duree.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        MyBase.InternalDeserializeOwnedData(reader, context)
        With reader
            Me._DtDebutValidite = .ReadOptimizedDateTime()
            Me._DtFinValidite = .ReadOptimizedDateTime()
            Me._TpsTravailJour = CType(.ReadObject(), Duree)
            Me._Commentaire = .ReadOptimizedString()
        End With
    End Sub

    Public Shadows Function Copy() As RefTpsTravailJour Implements ICopyable(Of RefTpsTravailJour).Copy
        Return CType(Me.CopyCore, RefTpsTravailJour)
    End Function

    ''' <summary>
    ''' Re-reads the stored row using this entity's own identifier.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
        Get
            Return ReadData(Me.IdTpsTravailJour)
        End Get
    End Property

    ''' <summary>
    ''' The primary key is set first, so IdTpsTravailJour reflects the row. The TpsTravailJour
    ''' column holds minutes, so 480 becomes a Duree of 0 days, 0 hours and 480 minutes. A null end
    ''' date becomes Date.MinValue and a null comment becomes an empty string.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        If dRow Is Nothing Then Throw New ArgumentNullException("dRow")
        MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IdTpsTravailJour")))
        _DtDebutValidite = CDate(dRow.Item("DtDebutValidite"))
        _DtFinValidite = If(dRow.IsNull("DtFinValidite"), Date.MinValue, CDate(dRow.Item("DtFinValidite")))
        _TpsTravailJour = New Duree(0, 0, CInt(dRow.Item("TpsTravailJour")), 0)
        _Commentaire = If(dRow.IsNull("Commentaire"), String.Empty, dRow.Item("Commentaire").ToString)
    End Sub

    ''' <summary>
    ''' Enregistre la période (mode "I", "U" ou "D") ; le temps de travail est envoyé en minutes.
    ''' </summary>
    Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
        ' Parameter names and SQL types must match the action procedure. Its result goes through
        ' ProcessEntityWithUpdateResults, whose Boolean is returned.
        Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
        paramMODE.Value = FillParameter(mode)
        Dim paramId As New SqlParameter("@IdTpsTravailJour", SqlDbType.Int)
        paramId.Value = FillParameter(Me.IdTpsTravailJour)
        Dim paramDtDebut As New SqlParameter("@DtDebutValidite", SqlDbType.DateTime)
        paramDtDebut.Value = FillParameter(Me.DateDebutValidite)
        Dim paramDtFin As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
        paramDtFin.Value = FillParameter(Me.DateFinValidite)
        Dim paramTps As New SqlParameter("@TpsTravailJour", SqlDbType.Int)
        ' Seconds divided by 60 give a Double, and CInt rounds it to a whole minute, with halves
        ' going to the even value. For example, 28,800 seconds gives 480, 90 seconds gives 2 and
        ' 150 seconds also gives 2.
        paramTps.Value = FillParameter(CInt(Me.TpsTravailJour.DureeTotaleSecondes / 60))
        Dim paramCommentaire As New SqlParameter("@Commentaire", SqlDbType.VarChar, 255)
        paramCommentaire.Value = FillParameter(Me.Commentaire)

        Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "ref.Action_CL_TPS_TRAVAIL_JOUR",
                                                              paramMODE, paramId, paramDtDebut, paramDtFin, paramTps, paramCommentaire))
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, each showing a warning and setting
    ''' Validated to False: duration present, duration positive, start date set, end not before
    ''' start, then no overlap. The overlap query is the only one that calls the database, and it is
    ''' reached only when the local checks pass.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnValidating(e)
        If Me.TpsTravailJour Is Nothing Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le temps de travail par jour est obligatoire !")
            e.Validated = False
            Exit Sub
        End If
        If Me.TpsTravailJour.DureeTotaleSecondes <= 0 Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le temps de travail par jour doit être supérieur à 0 minutes !")
            e.Validated = False
            Exit Sub
        End If
        ' Date.MinValue is treated as a missing start date.
        If Me.DateDebutValidite = Date.MinValue Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité du temps de travail par jour est obligatoire !")
            e.Validated = False
            Exit Sub
        End If
        ' An end date of Date.MinValue means the period has no end, so the order is checked only
        ' when an end date is set. Equal start and end dates pass this check.
        If Me.DateFinValidite <> Date.MinValue Then
            If Me.DateFinValidite < Me.DateDebutValidite Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de fin d'activité ne peut être inférieure à la date de début d'activité")
                e.Validated = False
                Exit Sub
            End If
        End If
        If EstChevauchement(Me) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La période de validité de ce temps de travail/jour est incompatible avec les autres périodes de ce temps de travail/jour !")
            e.Validated = False
            Exit Sub
        End If
    End Sub

#End Region

#Region " Propietes "

    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
        Get
            Return Me.IdTpsTravailJour.ToNumberInvariantString
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
        Get
            Return "Ref. Temps Travail/Jour"
        End Get
    End Property

    ''' <summary>
    ''' The key value set by FillEntityFromDataRow, converted to Integer.
    ''' </summary>
    Public ReadOnly Property IdTpsTravailJour() As Integer
        Get
            Return CInt(Me.DatabasePrimaryKeyValue)
        End Get
    End Property

    ''' <summary>
    ''' Each setter compares with Object.Equals and raises OnPropertyChanging and OnPropertyChanged
    ''' only when the value differs, so assigning the same value sends no notification.
    ''' </summary>
    Public Property DateDebutValidite() As Date
        Get
            Return Me._DtDebutValidite
        End Get
        Set(ByVal Value As Date)
            If Not Object.Equals(Me._DtDebutValidite, Value) Then
                Me.OnPropertyChanging("DateDebutValidite")
                Me._DtDebutValidite = Value
                Me.OnPropertyChanged("DateDebutValidite")
            End If
        End Set
    End Property

    Public Property DateFinValidite() As Date
        Get
            Return Me._DtFinValidite
        End Get
        Set(ByVal Value As Date)
            If Not Object.Equals(Me._DtFinValidite, Value) Then
                Me.OnPropertyChanging("DateFinValidite")
                Me._DtFinValidite = Value
                Me.OnPropertyChanged("DateFinValidite")
            End If
        End Set
    End Property

    Public Property TpsTravailJour() As Duree
        Get
            Return Me._TpsTravailJour
        End Get
        Set(ByVal Value As Duree)
            If Not Object.Equals(Me._TpsTravailJour, Value) Then
                Me.OnPropertyChanging("TpsTravailJour")
                Me._TpsTravailJour = Value
                Me.OnPropertyChanged("TpsTravailJour")
            End If
        End Set
    End Property

    Public Property Commentaire() As String
        Get
            Return Me._Commentaire
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me._Commentaire, Value) Then
                Me.OnPropertyChanging("Commentaire")
                Me._Commentaire = Value
                Me.OnPropertyChanged("Commentaire")
            End If
        End Set
    End Property

#End Region

#Region " Shared Methodes "

    Private Shared Function ReadData(ByVal id As Integer) As DataRow
        Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ref.sp_get_CL_TPS_TRAVAIL_JOUR_Id", New SqlParameter("@IdTpsTravailJour", id))
    End Function

    ''' <summary>
    ''' Sends the entity's identifier and validity dates to the overlap procedure and reads the
    ''' scalar result as a count. Any value above 0 means an overlap and 0 means none.
    ''' </summary>
    Public Shared Function EstChevauchement(ByVal tps As RefTpsTravailJour) As Boolean
        If tps Is Nothing Then Throw New ArgumentNullException("tps")
        Dim parIdTpsTravailJour As SqlParameter = New SqlParameter("@IdTpsTravailJour", SqlDbType.Int)
        Dim parDtDebutValidite As SqlParameter = New SqlParameter("@DtDebutValidite", SqlDbType.DateTime)
        Dim parDtFinValidite As SqlParameter = New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
        Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = NewEdeDataWorker.NewInstance
        parIdTpsTravailJour.Value = SqlServerWorker.FillParameter(tps.IdTpsTravailJour)
        parDtDebutValidite.Value = SqlServerWorker.FillParameter(tps.DateDebutValidite)
        parDtFinValidite.Value = SqlServerWorker.FillParameter(tps.DateFinValidite)
        Return CInt(worker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_CL_TPS_TRAVAIL_JOUR", parIdTpsTravailJour, parDtDebutValidite, parDtFinValidite)) > 0
    End Function

    ''' <summary>
    ''' Builds the entity from the row read for the identifier, passing row position 1.
    ''' </summary>
    Public Shared Function Load(ByVal id As Integer) As RefTpsTravailJour
        Return New RefTpsTravailJour(ReadData(id), 1)
    End Function

    Public Shared Function Load(ByVal dtRech As Date) As RefTpsTravailJour
        Return InternalLoad(dtRech)
    End Function

    ''' <summary>
    ''' Reads the row for the search date. When no row comes back, Nothing is returned instead of an
    ''' entity.
    ''' </summary>
    Private Shared Overloads Function InternalLoad(ByVal dtRech As Date) As RefTpsTravailJour
        Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ref.sp_get_CL_TPS_TRAVAIL_JOUR_DtRech", New SqlParameter("@DtRech", dtRech))
        If dRow Is Nothing Then Return Nothing
        Return New RefTpsTravailJour(dRow, 1)
    End Function
#End Region
End Class
End Namespace
