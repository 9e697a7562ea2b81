' Holds one category of the effectif calculation: a short and a long name, an age range, a sex
' code, a production type, an animal type and an extraction mode. An instance is filled from a
' database row and written back through a stored procedure. It is serialized through owned-data
' writer and reader hooks that must handle the fields in the same order. Shared lookups go through
' a dictionary of all categories keyed by IdCategorie. That dictionary is built on first use from
' CategorieEffectifCollection.Load and dropped after each successful save, so the next lookup
' rebuilds it.
Imports System.Runtime.Serialization
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.References
<Serializable()> _
Public NotInheritable Class CategorieEffectif
    Inherits NewEdeUpdatableDataEntity
    Implements ICopyable(Of CategorieEffectif)

#Region "Constructors"
    ''' <summary>
    ''' A new category starts as Export and Vache; NomCourt, Sexe and CodeModeExtraction stay
    ''' Nothing and fail validation until they are set.
    ''' </summary>
    Public Sub New()
        _TypeProduction = TypeProduction.Export
        _EstVache = TypeAnimal.Vache
    End Sub

    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        MyBase.New(dRow, rowPosition)
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

#Region "Serialization"
    <System.Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Fields are written in a fixed order that InternalDeserializeOwnedData reads back one by one.
    ''' Adding, removing or reordering a field here needs the same change there, or every later
    ''' field is read with the wrong type.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        MyBase.InternalSerializeOwnedData(writer, context)

        With writer
            .WriteOptimized(_NomCourt)
            .WriteOptimized(_NomLong)
            .WriteOptimized(_LimiteAgeDebut)
            .WriteOptimized(_LimiteAgeFin)
            .WriteOptimized(_Sexe)
            ' Enums are written as their Int32 values and cast back on reading, so renumbering
            ' TypeProduction or TypeAnimal changes what stored data means.
            .WriteOptimized(CInt(_TypeProduction))
            .WriteOptimized(CInt(_EstVache))
            .WriteOptimized(_CdModeExtraction)
            ' The mode object is written along with its code, so a deserialized category has both
            ' without a lookup through ModeExtractionEffectif.Load.
            .WriteObject(_ModeExtraction)
        End With
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            _NomCourt = .ReadOptimizedString()
            _NomLong = .ReadOptimizedString()
            _LimiteAgeDebut = .ReadOptimizedInt32()
            _LimiteAgeFin = .ReadOptimizedInt32()
            _Sexe = .ReadOptimizedString()
            _TypeProduction = CType(.ReadOptimizedInt32(), TypeProduction)
            _EstVache = CType(.ReadOptimizedInt32(), TypeAnimal)
            _CdModeExtraction = .ReadOptimizedString()
            _ModeExtraction = CType(.ReadObject(), ModeExtractionEffectif)
        End With
    End Sub
#End Region

#Region "ICopyable implementation"
    Public Shadows Function Copy() As CategorieEffectif Implements ICopyable(Of CategorieEffectif).Copy
        Return CType(MyBase.CopyCore(), CategorieEffectif)
    End Function
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Re-reads this category's row by its own key through ReadData.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
        Get
            Return CategorieEffectif.ReadData(Me.IdCategorie)
        End Get
    End Property

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        If dRow Is Nothing Then
            Throw New ArgumentNullException("dRow")
        End If
        SetObjectDatabasePrimaryKeyValue(CInt(dRow("IDCategorie")))
        _NomCourt = dRow("NomCourt").ToString()
        ' A null NomLong becomes an empty string; NomCourt, Sexe and CdModeExtraction go through
        ' ToString, which also turns a database null into an empty string.
        _NomLong = If(Not dRow.IsNull("NomLong"), dRow("NomLong").ToString(), String.Empty)
        _LimiteAgeDebut = CInt(dRow("LimiteAgeDebut"))
        _LimiteAgeFin = CInt(dRow("LimiteAgeFin"))
        _Sexe = dRow("Sexe").ToString()
        ' The Race column holds the TypeProduction value and EstVache holds the TypeAnimal value,
        ' both as integers.
        _TypeProduction = CType(CInt(dRow("Race")), TypeProduction)
        _EstVache = CType(CInt(dRow("EstVache")), TypeAnimal)
        _ModeExtraction = ModeExtractionEffectif.Load(dRow("CdModeExtraction").ToString())

        ' The code is taken from the loaded mode rather than from the row, and only when a mode is
        ' found; otherwise _CdModeExtraction keeps its previous value.
        If _ModeExtraction IsNot Nothing Then
            _CdModeExtraction = _ModeExtraction.IdModeExtraction
        End If
    End Sub

    ''' <summary>
    ''' Saves through ref.Action_EFF_CATEGORIE with the mode; after a success the shared cache is
    ''' reloaded on its next access.
    ''' </summary>
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The mode is sent as a single character; string fields go through FillParameter, while
        ' the integers and enum values are sent directly.
        Dim res As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ref.Action_EFF_CATEGORIE",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IDCategorie", SqlDbType.Int) With {.Value = IdCategorie},
            New SqlParameter("@NomCourt", SqlDbType.VarChar, 50) With {.Value = FillParameter(_NomCourt)},
            New SqlParameter("@NomLong", SqlDbType.VarChar, 200) With {.Value = FillParameter(_NomLong)},
            New SqlParameter("@LimiteAgeDebut", SqlDbType.Int) With {.Value = _LimiteAgeDebut},
            New SqlParameter("@LimiteAgeFin", SqlDbType.Int) With {.Value = _LimiteAgeFin},
            New SqlParameter("@Sexe", SqlDbType.Char, 1) With {.Value = FillParameter(_Sexe)},
            New SqlParameter("@Race", SqlDbType.Int) With {.Value = CInt(_TypeProduction)},
            New SqlParameter("@EstVache", SqlDbType.Int) With {.Value = CInt(_EstVache)},
            New SqlParameter("@CdModeExtraction", SqlDbType.VarChar, 10) With {.Value = FillParameter(_CdModeExtraction)})
        ' The cache is cleared only on success and before the update results are processed, so a
        ' failed save leaves the cached categories in place.
        If res.Success Then ResetDictionary()
        Return ProcessEntityWithUpdateResults(res)
    End Function

    Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If
        MyBase.OnValidating(e)
        ' Checks run in order and stop at the first failure, so the user sees one warning at a
        ' time.
        If (String.IsNullOrEmpty(_NomCourt)) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé court de cette catégorie d'effectif est obligatoire !")
            e.Validated = False
            Return
        End If
        ' A zero upper limit counts as missing. With limits 12 and 12, the next check fails,
        ' because the lower limit must be strictly below the upper one.
        If (_LimiteAgeFin = 0) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La limite d'âge supérieure de cette catégorie d'effectif est obligatoire !")
            e.Validated = False
            Return
        End If
        If (_LimiteAgeDebut >= _LimiteAgeFin) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La limite d'âge inférieure ne peut être supérieur à la limite d'âge supérieure de cette catégorie d'effectif est obligatoire !")
            e.Validated = False
            Return
        End If
        ' Only an unset code fails here: the Sexe setter always stores "1", "2" or "0", so
        ' Indefini passes.
        If (String.IsNullOrEmpty(_Sexe)) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le sexe de cette catégorie d'effectif est obligatoire !")
            e.Validated = False
            Return
        End If
        ' The code is empty after a ModeExtraction or CodeModeExtraction assignment that found no
        ' mode, so such an assignment fails this check.
        If (String.IsNullOrEmpty(_CdModeExtraction)) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de calcul d'effectif de cette catégorie d'effectif est obligatoire !")
            e.Validated = False
            Return
        End If
    End Sub

    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
        Get
            Return IdCategorie.ToNumberInvariantString()
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
        Get
            Return "Catégorie de calcul d'effectif"
        End Get
    End Property
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Read from the base primary key, which FillEntityFromDataRow sets from the IDCategorie
    ''' column.
    ''' </summary>
    Public ReadOnly Property IdCategorie() As Integer
        Get
            Return CType(DatabasePrimaryKeyValue(), Integer)
        End Get
    End Property

    Private _NomCourt As String
    Public Property NomCourt() As String
        Get
            Return _NomCourt
        End Get
        Set(ByVal value As String)
            ' Like the setters below, this raises change events only when the value differs, with
            ' OnPropertyChanging before the store and OnPropertyChanged after it.
            If Not Object.Equals(_NomCourt, value) Then
                OnPropertyChanging("NomCourt")
                _NomCourt = value
                OnPropertyChanged("NomCourt")
            End If
        End Set
    End Property

    Private _NomLong As String
    Public Property NomLong() As String
        Get
            Return _NomLong
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_NomLong, value) Then
                OnPropertyChanging("NomLong")
                _NomLong = value
                OnPropertyChanged("NomLong")
            End If
        End Set
    End Property

    Private _LimiteAgeDebut As Integer
    Public Property LimiteAgeDebut() As Integer
        Get
            Return _LimiteAgeDebut
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_LimiteAgeDebut, value) Then
                OnPropertyChanging("LimiteAgeDebut")
                _LimiteAgeDebut = value
                OnPropertyChanged("LimiteAgeDebut")
            End If
        End Set
    End Property

    Private _LimiteAgeFin As Integer
    Public Property LimiteAgeFin() As Integer
        Get
            Return _LimiteAgeFin
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_LimiteAgeFin, value) Then
                OnPropertyChanging("LimiteAgeFin")
                _LimiteAgeFin = value
                OnPropertyChanged("LimiteAgeFin")
            End If
        End Set
    End Property

    Private _Sexe As String
    ''' <summary>
    ''' Stored as a code string: "1" reads as Male, "2" as Femelle, and anything else, including
    ''' Nothing or any other value loaded from the database, as Indefini.
    ''' </summary>
    Public Property Sexe() As Sexe
        Get
            If _Sexe = "1" Then
                Return Elevage.Objets.Arsoe.Sexe.Male
            ElseIf _Sexe = "2" Then
                Return Elevage.Objets.Arsoe.Sexe.Femelle
            Else
                Return Elevage.Objets.Arsoe.Sexe.Indefini
            End If
        End Get
        Set(ByVal value As Sexe)
            Dim s As String
            ' Any value outside the three named ones is stored as "0", like Indefini.
            Select Case value
                Case Elevage.Objets.Arsoe.Sexe.Male
                    s = "1"
                Case Elevage.Objets.Arsoe.Sexe.Femelle
                    s = "2"
                Case Elevage.Objets.Arsoe.Sexe.Indefini
                    s = "0"
                Case Else
                    s = "0"
            End Select
            ' The comparison uses the string code, so setting Indefini while the code is Nothing
            ' or some other string still raises events and stores "0".
            If Not Object.Equals(_Sexe, s) Then
                OnPropertyChanging("Sexe")
                _Sexe = s
                OnPropertyChanged("Sexe")
            End If
        End Set
    End Property

    Private _TypeProduction As TypeProduction
    Public Property TypeProduction() As TypeProduction
        Get
            Return _TypeProduction
        End Get
        Set(ByVal value As TypeProduction)
            If Not Object.Equals(_TypeProduction, value) Then
                OnPropertyChanging("TypeProduction")
                _TypeProduction = value
                OnPropertyChanged("TypeProduction")
            End If
        End Set
    End Property

    Private _EstVache As TypeAnimal
    ''' <summary>
    ''' Backed by _EstVache and notified under the name TypeBovin; the database column keeps the
    ''' EstVache name.
    ''' </summary>
    Public Property TypeBovin() As TypeAnimal
        Get
            Return _EstVache
        End Get
        Set(ByVal value As TypeAnimal)
            If Not Object.Equals(_EstVache, value) Then
                OnPropertyChanging("TypeBovin")
                _EstVache = value
                OnPropertyChanged("TypeBovin")
            End If
        End Set
    End Property

    Private _CdModeExtraction As String
    Private _ModeExtraction As ModeExtractionEffectif
    Public Property ModeExtraction() As ModeExtractionEffectif
        Get
            Return _ModeExtraction
        End Get
        Set(ByVal value As ModeExtractionEffectif)
            ' ModeExtraction and CodeModeExtraction each write both fields together and announce
            ' all three related names, since ModeExtractionLibelle is derived from the mode.
            If Not Object.Equals(_ModeExtraction, value) Then
                OnPropertyChanging("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                _ModeExtraction = value
                ' A Nothing mode leaves an empty code, not Nothing.
                _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                OnPropertyChanged("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
            End If
        End Set
    End Property

    Public Property CodeModeExtraction() As String
        Get
            Return _CdModeExtraction
        End Get
        Set(ByVal value As String)
            ' The comparison uses the raw value, but the stored code comes from the loaded mode.
            ' An unknown code loads no mode and stores an empty string, so reading the property
            ' back does not return what was set.
            If Not Object.Equals(_CdModeExtraction, value) Then
                OnPropertyChanging("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                _ModeExtraction = ModeExtractionEffectif.Load(value)
                _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                OnPropertyChanged("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
            End If
        End Set
    End Property

    Public ReadOnly Property ModeExtractionLibelle() As String
        Get
            If _ModeExtraction IsNot Nothing Then
                Return _ModeExtraction.LibelleModeExtraction
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region "Shared Private members"
    ''' <summary>
    ''' Fetches one row through ref.sp_get_EFF_CATEGORIE_id; ReloadDataRow uses it.
    ''' </summary>
    Private Shared Function ReadData(ByVal id As Integer) As DataRow
        Return NewEdeDataWorker.NewInstance().
            GetDataRow(CommandType.StoredProcedure, "ref.sp_get_EFF_CATEGORIE_id",
                       New SqlParameter("@IDCategorie", id)
            )
    End Function

    Private Shared ReadOnly Property Dictionary() As CategorieEffectifDictionary
        Get
            ' The whole set is loaded on first access and again after ResetDictionary sets the
            ' field to Nothing; nothing else in this class refreshes it.
            If _DicRefCategorieEffectif Is Nothing Then
                _DicRefCategorieEffectif = CategorieEffectifDictionary.Load()
            End If
            Return _DicRefCategorieEffectif
        End Get
    End Property
    Private Shared _DicRefCategorieEffectif As CategorieEffectifDictionary
#End Region

#Region "Shared Public members"
    ''' <summary>
    ''' Returns Nothing for an unknown id; otherwise it returns the cached instance itself, so
    ''' changes made to it are seen by later lookups until the cache is reset.
    ''' </summary>
    Public Shared Function GetCategorieEffectif(ByVal idCategorieEffectif As Integer) As CategorieEffectif
        If Not Dictionary.ContainsKey(idCategorieEffectif) Then
            Return Nothing
        End If
        Return Dictionary(idCategorieEffectif)
    End Function

    Public Shared Function CategorieEffectifExists(ByVal idCategorieEffectif As Integer) As Boolean
        Return Dictionary.ContainsKey(idCategorieEffectif)
    End Function

    Private Shared Sub ResetDictionary()
        _DicRefCategorieEffectif = Nothing
    End Sub
#End Region

#Region "Inner class CategorieEffectifDictionary"
    <Serializable()>
    Private NotInheritable Class CategorieEffectifDictionary
        Inherits Dictionary(Of Integer, CategorieEffectif)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Add throws ArgumentException if two categories share an IdCategorie, so a duplicate key
        ''' makes the whole dictionary load fail.
        ''' </summary>
        Public Sub New(ByVal queryResult As IEnumerable(Of CategorieEffectif))
            For Each e In queryResult
                Me.Add(e.IdCategorie, e)
            Next
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Public Shared Function Load() As CategorieEffectifDictionary
            Return New CategorieEffectifDictionary(CategorieEffectifCollection.Load())
        End Function
    End Class
#End Region

End Class
End Namespace
