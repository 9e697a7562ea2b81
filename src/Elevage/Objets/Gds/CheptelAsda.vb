' Describes one period, with a start date and an optional end date, during which a herd carries a
' set of ASDA colours. The herd is identified by an IdentifiantCheptel with prefix "FR", and the
' colours are stored as letters in one string. Rows are read by id, or by herd and search date,
' and every save goes through one action procedure with a mode. Validation checks in order that a
' herd is present, a start date is set, the end falls after the start, and the database reports no
' overlap with other periods of the same herd. The Cheptel object is loaded lazily from the number
' and loaded again after the number changes.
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
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

#End Region

Namespace Elevage.Objets.Gds

#Region " Classe CheptelAsda "

    <Serializable>
    Public NotInheritable Class CheptelAsda
        Inherits NewEdeUpdatableDataEntity
        Implements ICopyable(Of CheptelAsda)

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
        ''' The write order is herd number as an object, start, end, then the colour string, and
        ''' InternalDeserializeOwnedData reads them back in that order. The lazy herd fields
        ''' _LoadedCheptel and _Cheptel are not written here.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter,
                                                           ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            Call MyBase.InternalSerializeOwnedData(writer, context)
            Call writer.WriteObject(_NumCheptel)
            Call writer.WriteOptimized(_DtDebut)
            Call writer.WriteOptimized(_DtFin)
            Call writer.WriteOptimized(_TypeAsda)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader,
                                                             ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            Call MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _NumCheptel = DirectCast(.ReadObject(), IdentifiantCheptel)
                _DtDebut = .ReadOptimizedDateOnly()
                _DtFin = .ReadOptimizedDateOnly()
                _TypeAsda = .ReadOptimizedString()
            End With
        End Sub

#End Region

#Region " ICopyable Members "

        ''' <summary>
        ''' DirectCast needs CopyCore to return a CheptelAsda; any other type raises
        ''' InvalidCastException.
        ''' </summary>
        Public Overloads Function Copy() As CheptelAsda Implements ICopyable(Of CheptelAsda).Copy
            Return DirectCast(MyBase.CopyCore(), CheptelAsda)
        End Function

#End Region

#Region " Base données "

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdGdsCheptelAsda)
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            Call Me.SetObjectDatabasePrimaryKeyValue(CType(dRow("IdGdsCheptelAsda"), Integer))
            ' The number is always rebuilt with prefix "FR" from the Cheptel column. The colour
            ' string is trimmed so padding never counts as letters. _LoadedCheptel is cleared so
            ' the next Cheptel read loads the herd for this row's number.
            _NumCheptel = New IdentifiantCheptel("FR", dRow("Cheptel").ToString())
            _DtDebut = DateOnlyHelper.FromDB(dRow, "DtDebut")
            _DtFin = DateOnlyHelper.FromDB(dRow, "DtFin")
            _TypeAsda = dRow("TypeAsda").ToString.Trim()
            _LoadedCheptel = False
        End Sub

        ''' <summary>
        ''' Enregistre la période selon le mode ("I", "U" ou "D"). Un ajout reçoit l'identifiant
        ''' créé ; une date de fin ouverte (DateOnly.MinValue) est enregistrée à NULL.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            Dim pMode As New SqlParameter("@MODE", SqlDbType.Char, 1)
            Dim pIdGdsCheptelAsda As New SqlParameter("@IdGdsCheptelAsda", SqlDbType.Int)
            Dim pNumeroCheptel As New SqlParameter("@Cheptel", SqlDbType.Char, 8)
            Dim pDtDebut As New SqlParameter("@DtDebut", SqlDbType.Date)
            Dim pDtFin As New SqlParameter("@DtFin", SqlDbType.Date)
            Dim pTypeAsda As New SqlParameter("@TypeAsda", SqlDbType.VarChar, 3)
            pMode.Value = FillParameter(mode)
            pIdGdsCheptelAsda.Value = FillParameter(IdGdsCheptelAsda)
            ' With no herd number, the ?. operator passes Nothing to FillParameter instead of
            ' throwing.
            pNumeroCheptel.Value = FillParameter(_NumCheptel?.Numero)
            pDtDebut.Value = FillParameter(_DtDebut)
            pDtFin.Value = FillParameter(_DtFin)
            pTypeAsda.Value = FillParameter(_TypeAsda)
            Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_GDS_CHEPTEL_ASDA",
                                                                  pMode, pIdGdsCheptelAsda, pNumeroCheptel, pDtDebut, pDtFin, pTypeAsda))
        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            Call MyBase.OnValidating(e)
            '   Test 1 : le cheptel doit être renseigné
            If Me.Cheptel Is Nothing Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le cheptel est obligatoire !")
                e.Validated = False
                Exit Sub
            End If
            '   Test 2: Date debut
            If _DtDebut = Nothing Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début est obligatoire !")
                e.Validated = False
                Exit Sub
            End If
            '   Test 3: Date de fin
            If _DtFin <> Nothing AndAlso
               _DtFin <= _DtDebut Then
                Call UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin ne peut être inférieure ou égale à la date de début !")
                e.Validated = False
                Exit Sub
            End If
            '   Test 4 : pas de chevauchement autorisé pour un même cheptel
            If CheptelAsda.EstChevauchement(Me) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité pour ce cheptel est incompatible avec les autres périodes pour ce cheptel !")
                e.Validated = False
            End If
        End Sub

#End Region

#Region " Identité MDM "

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return IdGdsCheptelAsda.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Info ASDA pour un cheptel"
            End Get
        End Property

#End Region

#Region " Propriétés "

        Public ReadOnly Property IdGdsCheptelAsda As Integer
            Get
                Return CInt(Me.DatabasePrimaryKeyValue)
            End Get
        End Property

        Private _NumCheptel As IdentifiantCheptel
        Public Property NumeroCheptel As IdentifiantCheptel
            Get
                Return _NumCheptel
            End Get
            Set(ByVal value As IdentifiantCheptel)
                ' A new number clears _LoadedCheptel so the next Cheptel read loads the matching
                ' herd. The notifications name both NumeroCheptel and Cheptel, since both change
                ' together.
                If Not Object.Equals(_NumCheptel, value) Then
                    Call Me.OnPropertyChanging("NumeroCheptel", "Cheptel")
                    _NumCheptel = value
                    _LoadedCheptel = False
                    Call Me.OnPropertyChanged("NumeroCheptel", "Cheptel")
                End If
            End Set
        End Property

        ''' <summary>
        ''' With no number, the cached herd is cleared, and Cheptel.Load is then still called with
        ''' Nothing. Whatever it returns is kept and marked as loaded.
        ''' </summary>
        Private Sub LoadCheptel()
            If _NumCheptel Is Nothing Then
                _LoadedCheptel = False
                _Cheptel = Nothing
            End If
            If Not _LoadedCheptel Then
                _Cheptel = Cheptel.Load(_NumCheptel)
                _LoadedCheptel = True
            End If
        End Sub

        Private _LoadedCheptel As Boolean
        Private _Cheptel As Cheptel
        ''' <summary>
        ''' The herd is loaded at most once per number; later reads return the cached object until
        ''' NumeroCheptel or a row fill resets the flag.
        ''' </summary>
        Public ReadOnly Property Cheptel As Cheptel
            Get
                If Not _LoadedCheptel Then
                    Call Me.LoadCheptel()
                End If
                Return _Cheptel
            End Get
        End Property

        Private _DtDebut As DateOnly
        Public Property DateDebut As DateOnly
            Get
                Return _DtDebut
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtDebut, value) Then
                    Call Me.OnPropertyChanging("DateDebut")
                    _DtDebut = value
                    Call Me.OnPropertyChanged("DateDebut")
                End If
            End Set
        End Property

        Private _DtFin As DateOnly
        Public Property DateFin As DateOnly
            Get
                Return _DtFin
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtFin, value) Then
                    Call Me.OnPropertyChanging("DateFin")
                    _DtFin = value
                    Call Me.OnPropertyChanged("DateFin")
                End If
            End Set
        End Property

        Private _TypeAsda As String
        ''' <summary>
        ''' Each colour property tests one letter in _TypeAsda: V, J or R. Setting True appends the
        ''' letter, and setting False removes it. Starting from an empty string, AsdaJaune = True
        ''' gives "J", then AsdaRouge = True gives "JR", then AsdaJaune = False gives "R". The
        ''' equality guard prevents a letter being appended twice, so the string never exceeds three
        ''' letters, which fits the VarChar(3) parameter. Because the getter reports False for a
        ''' Nothing string, Replace is never reached on Nothing, and appending to Nothing yields
        ''' just the letter.
        ''' </summary>
        Public Property AsdaVerte As Boolean
            Get
                If String.IsNullOrEmpty(_TypeAsda) Then
                    Return False
                End If
                Return _TypeAsda.Contains("V"c)
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(Me.AsdaVerte, value) Then
                    Call Me.OnPropertyChanging("AsdaVerte")
                    _TypeAsda = If(value, _TypeAsda & "V", _TypeAsda.Replace("V", ""))
                    Call Me.OnPropertyChanged("AsdaVerte")
                End If
            End Set
        End Property

        Public Property AsdaJaune As Boolean
            Get
                If String.IsNullOrEmpty(_TypeAsda) Then
                    Return False
                End If
                Return _TypeAsda.Contains("J"c)
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(Me.AsdaJaune, value) Then
                    Call Me.OnPropertyChanging("AsdaJaune")
                    _TypeAsda = If(value, _TypeAsda & "J", _TypeAsda.Replace("J", ""))
                    Call Me.OnPropertyChanged("AsdaJaune")
                End If
            End Set
        End Property

        Public Property AsdaRouge As Boolean
            Get
                If String.IsNullOrEmpty(_TypeAsda) Then
                    Return False
                End If
                Return _TypeAsda.Contains("R"c)
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(Me.AsdaRouge, value) Then
                    Call Me.OnPropertyChanging("AsdaRouge")
                    _TypeAsda = If(value, _TypeAsda & "R", _TypeAsda.Replace("R", ""))
                    Call Me.OnPropertyChanged("AsdaRouge")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A period is active exactly when it has no end date, that is when _DtFin holds the
        ''' default DateOnly.
        ''' </summary>
        Public ReadOnly Property EstActif As Boolean
            Get
                Return _DtFin = Nothing
            End Get
        End Property
        
#End Region

#Region " Méthodes d'accès au données "		

        Private Shared Function ReadData(ByVal id As Integer) As DataRow
            Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                             "ede.sp_get_GDS_CHEPTEL_ASDA_Id",
                                                             New SqlParameter("@IdGdsCheptelAsda", id))
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches the id.
        ''' </summary>
        Public Shared Function Load(ByVal id As Integer) As CheptelAsda
            Dim drw As DataRow = ReadData(id)
            If drw IsNot Nothing Then
                Return New CheptelAsda(drw, 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Throws ArgumentNullException for a Nothing herd or a default date, then delegates to the
        ''' overload taking the herd number.
        ''' </summary>
        Public Shared Function Load(ByVal chept As Cheptel,
                                    ByVal dt As DateOnly) As CheptelAsda
            ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
            If dt = Nothing Then
                Throw New ArgumentNullException(NameOf(dt))
            End If
            Return CheptelAsda.Load(chept.NumeroCheptel, dt)
        End Function
        
        Public Shared Function Load(ByVal numeroCheptel As IdentifiantCheptel,
                                    ByVal dt As DateOnly) As CheptelAsda
            ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
            If dt = Nothing Then
                Throw New ArgumentNullException(NameOf(dt))
            End If
            ' The row is chosen by the procedure from the herd number and the search date; when it
            ' returns no row, this method returns Nothing.
            Dim drw As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                           "ede.sp_get_GDS_CHEPTEL_ASDA_CheptelDtRech",
                                                                           New SqlParameter("@Cheptel", numeroCheptel.Numero),
                                                                           New SqlParameter("@DtRech", dt))
            If drw IsNot Nothing Then
                Return New CheptelAsda(drw, 1)
            End If
            Return Nothing
        End Function

#End Region

#Region " Méthodes d'accès aux données via serviceAgent en cache "

#End Region

#Region " Méthodes complémentaires "

        ''' <summary>
        ''' Counts, in the database, the periods of the same herd that clash with the given dates;
        ''' any count above 0 means an overlap. The id is sent with the herd and dates.
        ''' NumeroCheptel is dereferenced without ?., so a Nothing number raises
        ''' NullReferenceException.
        ''' </summary>
        Public Shared Function EstChevauchement(ByVal asda As CheptelAsda) As Boolean
            ArgumentNullException.ThrowIfNull(asda, NameOf(asda))
            Dim pIdGdsCheptelAsda As New SqlParameter("@IdGdsCheptelAsda", SqlDbType.Int)
            Dim pNumeroCheptel As New SqlParameter("@Cheptel", SqlDbType.Char, 8)
            Dim pDtDebut As New SqlParameter("@DtDebut", SqlDbType.Date)
            Dim pDtFin As New SqlParameter("@DtFin", SqlDbType.Date)

            Dim dataworker As NewLordarenDataWorker = Lordaren.Data.NewEdeDataWorker.NewInstance()
            pIdGdsCheptelAsda.Value = SqlServerWorker.FillParameter(asda.IdGdsCheptelAsda)
            pNumeroCheptel.Value = SqlServerWorker.FillParameter(asda.NumeroCheptel.Numero)
            pDtDebut.Value = SqlServerWorker.FillParameter(asda.DateDebut)
            ' An open end goes through FillParameter in the same way as in the save, as the
            ' default DateOnly.
            pDtFin.Value = SqlServerWorker.FillParameter(asda.DateFin)
            Return CInt(dataworker.ExecuteScalar(CommandType.StoredProcedure,
                                                 "ede.sp_getchevauchement_GDS_CHEPTEL_ASDA",
                                                 pIdGdsCheptelAsda,
                                                 pNumeroCheptel,
                                                 pDtDebut,
                                                 pDtFin)) > 0
        End Function

#End Region

    End Class

#End Region

End Namespace
