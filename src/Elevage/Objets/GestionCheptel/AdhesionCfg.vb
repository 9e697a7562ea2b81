Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.GestionCheptel

  ''' <summary>
  ''' Classe de gestion/historique des conventions/adhésions à la CFG
  ''' </summary>
  <Serializable()> Public NotInheritable Class AdhesionCfg : Inherits NewEdeUpdatableDataEntity
    Implements ICopyable(Of AdhesionCfg)

#Region " Champs privés de la Classe "
    ''' <summary>
    ''' Herd identifier, rebuilt on load from the fixed country code "FR" and the Cheptel column.
    ''' </summary>
    Private _NumeroCheptel As Arsoe.IdentifiantCheptel
    Private _NumCFG As String
    Private _Comptable As String
    ''' <summary>
    ''' The closing date is kept as text, not as a Date, and is Nothing when the column is null.
    ''' </summary>
    Private _DtCloture As String
    ''' <summary>
    ''' Date.MinValue in _DtRadiation stands for a null DtRadiation column.
    ''' </summary>
    Private _DtAdhesion, _DtRadiation As Date

    Private _Commentaire As String
    Private _ConventionOk As Boolean
#End Region 'Champs privés de la Classe

#Region " Constructeurs de la Classe "
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Used by the shared Load functions, which always pass 1 as the row position.
    ''' </summary>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

#End Region 'Constructeurs de la Classe

#Region "Sérialisation..."
    <Security.SecurityCritical()> Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Writes the base data first, then the eight fields in a fixed order;
    ''' InternalDeserializeOwnedData reads them back in exactly that order, so adding or moving a
    ''' field means changing both methods together, or every later value lands in the wrong field.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
      ArgumentNullException.ThrowIfNull(writer)
      MyBase.InternalSerializeOwnedData(writer, context)
      writer.WriteObject(_NumeroCheptel)
      writer.WriteOptimized(_NumCFG)
      writer.WriteOptimized(_Comptable)
      writer.WriteOptimized(_DtCloture)
      writer.WriteOptimized(_DtAdhesion)
      writer.WriteOptimized(_DtRadiation)
      writer.WriteOptimized(_Commentaire)
      writer.Write(_ConventionOk)
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      ArgumentNullException.ThrowIfNull(reader)
      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        ' Mirrors the write order: the herd identifier as an object, then the strings and dates
        ' with the optimized readers, and the Boolean last.
        _NumeroCheptel = DirectCast(.ReadObject, Arsoe.IdentifiantCheptel)
        _NumCFG = .ReadOptimizedString
        _Comptable = .ReadOptimizedString
        _DtCloture = .ReadOptimizedString
        _DtAdhesion = .ReadOptimizedDateTime
        _DtRadiation = .ReadOptimizedDateTime
        _Commentaire = .ReadOptimizedString
        _ConventionOk = .ReadBoolean
      End With 'reader
    End Sub

    ''' <summary>
    ''' Returns a typed copy by casting the result of the base CopyCore.
    ''' </summary>
    Public Shadows Function Copy() As AdhesionCfg Implements ICopyable(Of AdhesionCfg).Copy
      Return DirectCast(CopyCore(), AdhesionCfg)
    End Function

#End Region 'Sérialisation...

#Region "Chargement des champs depuis la Source de Données..."
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' A reload uses the same stored procedure as Load(id), keyed on the current Id.
        Return ReadData(Id)
      End Get
    End Property

    ''' <summary>
    ''' Comptable and Commentaire become String.Empty when null, DtCloture becomes Nothing and
    ''' DtRadiation becomes Date.MinValue; DtAdhesion and ConventionOK are converted with no null
    ''' check, so CDate and CBool throw on a DBNull in those columns.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow)
      'Valorisation de l'identifiant de l'enregistrement dans cet objet...
      MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("ID"), Int32))
      ' The country code is always "FR", whatever the row holds; the column supplies only the herd
      ' number.
      _NumeroCheptel = New Arsoe.IdentifiantCheptel("FR", dRow("Cheptel").ToString)
      _NumCFG = dRow("NumCFG").ToString
      _Comptable = If(dRow.IsNull("Comptable"), String.Empty, dRow("Comptable").ToString)
      _DtCloture = If(dRow.IsNull("DtCloture"), Nothing, dRow("DtCloture").ToString)
      _DtAdhesion = CDate(dRow("DtAdhesion"))
      _DtRadiation = If(dRow.IsNull("DtRadiation"), Date.MinValue, CDate(dRow("DtRadiation")))
      _Commentaire = If(dRow.IsNull("Commentaire"), String.Empty, dRow("Commentaire").ToString)
      _ConventionOk = CBool(dRow("ConventionOK"))
    End Sub
#End Region 'Chargement des champs depuis la Source de Données...

#Region "Surcharges relatives à l'identification de l'entité..."
    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
      Get
        ' The business identity is the record Id in invariant number form, not the herd number.
        Return Id.ToNumberInvariantString
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
      Get
        Return "Adhésion Convention C.F.G"
      End Get
    End Property
#End Region 'Fin de la zone relative aux surcharges liées à l'identification de l'entité...

#Region "Accès aux Propriétés & Champs "
    Public ReadOnly Property Id() As Integer
      Get
        Return CInt(DatabasePrimaryKeyValue)
      End Get
    End Property

    Public Property NumeroCheptel() As Arsoe.IdentifiantCheptel
      Get
        Return _NumeroCheptel
      End Get
      Set(ByVal value As Arsoe.IdentifiantCheptel)
        ' Each setter compares with Object.Equals and skips both notifications when the value is
        ' unchanged.
        If Not Object.Equals(_NumeroCheptel, value) Then
          OnPropertyChanging(NameOf(NumeroCheptel))
          _NumeroCheptel = value
          OnPropertyChanged(NameOf(NumeroCheptel))
        End If
      End Set
    End Property

    Public Property NumeroCfg() As String
      Get
        Return _NumCFG
      End Get
      Set(ByVal value As String)
        If Not Object.Equals(_NumCFG, value) Then
          ' NumeroCfgFormatted is derived from _NumCFG, so both property names are announced
          ' together.
          OnPropertyChanging({NameOf(NumeroCfg), NameOf(NumeroCfgFormatted)})
          _NumCFG = value
          OnPropertyChanged({NameOf(NumeroCfg), NameOf(NumeroCfgFormatted)})
        End If
      End Set
    End Property

    Public ReadOnly Property NumeroCfgFormatted() As String
      Get
        Dim numCfg As Int32
        ' Text that parses as Int32 is formatted with the "00 000 000" pattern; anything else,
        ' including Nothing or text with letters, is returned unchanged.
        Return If(Int32.TryParse(_NumCFG, numCfg), numCfg.ToCustomString("00 000 000"), _NumCFG)
      End Get
    End Property

    Public Property Comptable() As String
      Get
        Return _Comptable
      End Get
      Set(ByVal value As String)
        If Not Object.Equals(_Comptable, value) Then
          OnPropertyChanging({NameOf(Comptable), NameOf(ComptableFormatted)})
          _Comptable = value
          OnPropertyChanged({NameOf(Comptable), NameOf(ComptableFormatted)})
        End If
      End Set
    End Property

    Public ReadOnly Property ComptableFormatted() As String
      Get
        Dim comptableInt As Int32
        ' Numeric text goes through ToNumberFixedString(2); text that does not parse as Int32
        ' comes back exactly as stored.
        Return If(Int32.TryParse(_Comptable, comptableInt), comptableInt.ToNumberFixedString(2), _Comptable)
      End Get
    End Property

    Public Property DateCloture() As String
      Get
        Return _DtCloture
      End Get
      Set(ByVal value As String)
        If Not Object.Equals(_DtCloture, value) Then
          OnPropertyChanging(NameOf(DateCloture))
          _DtCloture = value
          OnPropertyChanged(NameOf(DateCloture))
        End If
      End Set
    End Property

    Public Property DateAdhesion() As Date
      Get
        Return _DtAdhesion
      End Get
      Set(ByVal value As Date)
        If Not Object.Equals(_DtAdhesion, value) Then
          OnPropertyChanging(NameOf(DateAdhesion))
          _DtAdhesion = value
          OnPropertyChanged(NameOf(DateAdhesion))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Date.MinValue here means the row had no radiation date.
    ''' </summary>
    Public Property DateRadiation() As Date
      Get
        Return _DtRadiation
      End Get
      Set(ByVal value As Date)
        If Not Object.Equals(_DtRadiation, value) Then
          OnPropertyChanging(NameOf(DateRadiation))
          _DtRadiation = value
          OnPropertyChanged(NameOf(DateRadiation))
        End If
      End Set
    End Property

    Public Property Commentaire() As String
      Get
        Return _Commentaire
      End Get
      Set(ByVal value As String)
        If Not Object.Equals(_Commentaire, value) Then
          OnPropertyChanging(NameOf(Commentaire))
          _Commentaire = value
          OnPropertyChanged(NameOf(Commentaire))
        End If
      End Set
    End Property

    Public Property ConventionOk() As Boolean
      Get
        Return _ConventionOk
      End Get
      Set(ByVal value As Boolean)
        If Not Object.Equals(_ConventionOk, value) Then
          OnPropertyChanging(NameOf(ConventionOk))
          _ConventionOk = value
          OnPropertyChanged(NameOf(ConventionOk))
        End If
      End Set
    End Property
#End Region 'Accès aux Propriétés & Champs

#Region " Propriétés/Méthodes 'non synchronisées' "
    ''' <summary>
    ''' Each read calls Arsoe.Cheptel.Load again with the stored identifier; this class caches
    ''' nothing, so repeated reads repeat the load.
    ''' </summary>
    Public ReadOnly Property Cheptel() As Arsoe.Cheptel
      Get
        Return Arsoe.Cheptel.Load(_NumeroCheptel)
      End Get
    End Property

#End Region 'Propriétés/Méthodes 'non synchronisées'

#Region " Partie Shared..."
    ''' <summary>
    ''' Used by both Load(id) and ReloadDataRow, so an initial load and a reload read a record the
    ''' same way.
    ''' </summary>
    Private Shared Function ReadData(ByVal id As Int32) As DataRow
      Dim cfgSql As SqlServerWorker = Data.NewEdeDataWorker.NewInstance
      Return cfgSql.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CFG_ADHESION_by_ID", New SqlParameter("@ID", id))
    End Function

#Region "Chargement depuis la source de données..."
    Public Shared Function Load(ByVal id As Int32) As AdhesionCfg
      Dim dRow As DataRow = ReadData(id)
      ' When the worker gives no row, an unknown ID yields Nothing rather than an exception.
      Return If(dRow Is Nothing, Nothing, New AdhesionCfg(dRow, 1))
    End Function

    ''' <summary>
    ''' Throws on a null herd, then hands its identifier to the identifier overload.
    ''' </summary>
    Public Shared Function Load(ByVal chept As Arsoe.Cheptel) As AdhesionCfg
      ArgumentNullException.ThrowIfNull(chept)
      Return Load(chept.NumeroCheptel)
    End Function

    Public Shared Function Load(ByVal numeroCheptel As Arsoe.IdentifiantCheptel) As AdhesionCfg
      ArgumentNullException.ThrowIfNull(numeroCheptel)
      Dim cfgSql As SqlServerWorker = Data.NewEdeDataWorker.NewInstance
      ' Rows are sorted with the latest DtAdhesion first, so when the worker keeps the first row
      ' of the result, the entity built is the herd's most recent adhesion; only the numeric part
      ' of the identifier is sent.
      Dim dRow As DataRow = cfgSql.GetDataRow(CommandType.Text, "SELECT * FROM ede.CFG_ADHESION WHERE (Cheptel=@NumCheptel) ORDER BY DtAdhesion Desc;", New SqlParameter("@NumCheptel", numeroCheptel.Numero))
      Return If(dRow Is Nothing, Nothing, New AdhesionCfg(dRow, 1))
    End Function
#End Region 'Chargement depuis la source de données...

#End Region 'Partie Shared...

  End Class 'AdhesionCfg

End Namespace 'Lordaren.Elevage.Objets.GestionCheptel
