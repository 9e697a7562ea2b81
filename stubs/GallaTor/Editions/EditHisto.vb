' Stand-in for the GallaTor framework (GallaTor.Objets.Editions and .SqlServer: edition history),
' outside code that no registry serves: only the members that src/ calls, written from its callers.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer

Namespace GallaTor.Objets.Editions

    ''' <summary>How a document was edited (stored in the history as TypeEdition).</summary>
    Public Enum ModeEdition
        NonDefini = 0
        Masse = 1
        Ponctuelle = 2
        Relance = 3
    End Enum

    ''' <summary>An edited document kept in the history, with its follow-ups (one per rank).</summary>
    Public Interface IEditHisto
        ReadOnly Property Id As Int32
        ReadOnly Property Suivis As IList
        ReadOnly Property Modele As BaseModeleEdition
        ReadOnly Property ExternalLink As BaseEditLinkedObject
        Sub AddSuivi(suivi As IEditHistoSuivi)
        Function SaveToDatabase() As Boolean
    End Interface

    ''' <summary>One edition (rank 0) or reminder (rank 1...) of a history, and its reply.</summary>
    Public Interface IEditHistoSuivi
        ReadOnly Property Rang As Byte
        ReadOnly Property DateHeureEdition As DateTime
        ReadOnly Property EstDernierRang As Boolean
        Property SuiviReponse As Boolean
        Property CodeReponse As String
        Property DateReponse As DateTime
    End Interface

    ''' <summary>A history seen at one of its ranks.</summary>
    Public Interface IEditHistoView
        ReadOnly Property EditionHistorisee As IEditHisto
    End Interface

    ''' <summary>The object an edited document is about: an id in a table that TypeObjet names.</summary>
    <Serializable()>
    Public Class BaseEditLinkedObject
        Implements ISerializable

        Public Sub New(id As Int32, type As Int32)
            Me.Id = id
            TypeObjet = type
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            Id = info.GetInt32("Id")
            TypeObjet = info.GetInt32("TypeObjet")
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("Id", Id)
            info.AddValue("TypeObjet", TypeObjet)
        End Sub

        Public Property Id As Int32
        Public Property TypeObjet As Int32

    End Class

    ''' <summary>
    ''' One row per (history, rank): the history and the follow-up of that rank; saving it saves the
    ''' history.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseEditHistoView
        Inherits SqlServerUpdatableDataEntity
        Implements IEditHistoView

        Private _EditHisto As IEditHisto
        Private _Rang As Byte

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_EditHisto)
            writer.Write(_Rang)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _EditHisto = CType(reader.ReadObject(), IEditHisto)
            _Rang = reader.ReadByte()
        End Sub

        Protected Sub CreateView(editHisto As IEditHisto, rang As Byte)
            _EditHisto = editHisto
            _Rang = rang
        End Sub

        Public ReadOnly Property EditionHistorisee As IEditHisto Implements IEditHistoView.EditionHistorisee
            Get
                Return _EditHisto
            End Get
        End Property

        Public ReadOnly Property Id As Int32
            Get
                Return _EditHisto.Id
            End Get
        End Property

        Public ReadOnly Property Rang As Byte
            Get
                Return _Rang
            End Get
        End Property

        ''' <summary>The follow-up of this rank (Nothing when the history has no such rank).</summary>
        Public ReadOnly Property Suivi As IEditHistoSuivi
            Get
                Return _EditHisto.Suivis.Cast(Of IEditHistoSuivi)().FirstOrDefault(Function(s) s.Rang = _Rang)
            End Get
        End Property

        Public ReadOnly Property DateHeureEdition As DateTime
            Get
                Return Suivi.DateHeureEdition
            End Get
        End Property

        Public ReadOnly Property EstDernierRang As Boolean
            Get
                Return Suivi.EstDernierRang
            End Get
        End Property

        Public ReadOnly Property Modele As BaseModeleEdition
            Get
                Return _EditHisto.Modele
            End Get
        End Property

        Public ReadOnly Property ExternalLink As BaseEditLinkedObject
            Get
                Return _EditHisto.ExternalLink
            End Get
        End Property

        Public MustOverride ReadOnly Property DenominationTiers As String
        Public MustOverride ReadOnly Property DenominationCourteTiers As String
        Public MustOverride ReadOnly Property CommuneTiers As String
        Public MustOverride ReadOnly Property IdentifiantTiers As String

    End Class

End Namespace

Namespace GallaTor.Objets.Editions.SqlServer

    ''' <summary>
    ''' An edited document kept in a SQL Server history: template, mode, linked object, the code of
    ''' the addressee (CodeExterne) and its follow-ups, loaded on first use by LoadRelatedSuivis.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHisto
        Inherits SqlServerUpdatableDataEntity
        Implements IEditHisto

        Private _CodeExterne As String
        Private _CodeModele As Int32
        Private _TypeEdition As ModeEdition
        Private _ExternalLink As BaseEditLinkedObject
        Private _Suivis As IList
        Private _LoadedSuivis As Boolean
        <NonSerialized()> Private _LoadingSuivi As Boolean
        <NonSerialized()> Private _Modele As BaseModeleEdition
        <NonSerialized()> Private _DataStateLock As Guid

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_CodeExterne)
            writer.WriteOptimized(_CodeModele)
            writer.WriteOptimized(CInt(_TypeEdition))
            writer.WriteObject(_ExternalLink)
            writer.Write(_LoadedSuivis)
            writer.WriteObject(_Suivis)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeExterne = reader.ReadOptimizedString()
            _CodeModele = reader.ReadOptimizedInt32()
            _TypeEdition = CType(reader.ReadOptimizedInt32(), ModeEdition)
            _ExternalLink = CType(reader.ReadObject(), BaseEditLinkedObject)
            _LoadedSuivis = reader.ReadBoolean()
            _Suivis = CType(reader.ReadObject(), IList)
        End Sub

        ''' <summary>A new reading of the row: the follow-ups and the template are read again on use.</summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            _LoadedSuivis = False
            _Modele = Nothing
        End Sub

        ''' <summary>The history's key (0 until it is saved).</summary>
        Public ReadOnly Property Id As Int32 Implements IEditHisto.Id
            Get
                Return If(DatabasePrimaryKeyValue Is Nothing, 0, CInt(DatabasePrimaryKeyValue))
            End Get
        End Property

        ''' <summary>Code of the addressee in its own table ("" when none).</summary>
        Public Overridable Property CodeExterne As String
            Get
                Return If(_CodeExterne, String.Empty)
            End Get
            Set(value As String)
                SetValue(_CodeExterne, value, "CodeExterne")
            End Set
        End Property

        Public Property CodeModele As Int32
            Get
                Return _CodeModele
            End Get
            Set(value As Int32)
                If SetValue(_CodeModele, value, "CodeModele") Then _Modele = Nothing
            End Set
        End Property

        Public Property TypeEdition As ModeEdition
            Get
                Return _TypeEdition
            End Get
            Set(value As ModeEdition)
                SetValue(_TypeEdition, value, "TypeEdition")
            End Set
        End Property

        Public Property ExternalLink As BaseEditLinkedObject Implements IEditHisto.ExternalLink
            Get
                Return _ExternalLink
            End Get
            Set(value As BaseEditLinkedObject)
                SetValue(_ExternalLink, value, "ExternalLink")
            End Set
        End Property

        ''' <summary>The template of CodeModele, given by GiveModele on first read.</summary>
        Public ReadOnly Property Modele As BaseModeleEdition Implements IEditHisto.Modele
            Get
                If _Modele Is Nothing AndAlso _CodeModele <> 0 Then _Modele = GiveModele(_CodeModele)
                Return _Modele
            End Get
        End Property

        Protected MustOverride Function GiveModele(idModele As Int32) As BaseModeleEdition

        Private Function SetValue(Of T)(ByRef field As T, value As T, name As String) As Boolean
            If Object.Equals(field, value) Then Return False
            OnPropertyChanging(name)
            field = value
            OnPropertyChanged(name)
            Return True
        End Function

#Region "Suivis"

        ''' <summary>The follow-ups, loaded by LoadRelatedSuivis on first read.</summary>
        Public ReadOnly Property Suivis As IList Implements IEditHisto.Suivis
            Get
                LoadRelatedSuivis()
                Return _Suivis
            End Get
        End Property

        Protected MustOverride Sub LoadRelatedSuivis()

        Protected ReadOnly Property LoadedSuivis As Boolean
            Get
                Return _LoadedSuivis
            End Get
        End Property

        Protected ReadOnly Property LoadingSuiviEncours As Boolean
            Get
                Return _LoadingSuivi
            End Get
        End Property

        Protected Sub BeginLoadingSuivi()
            _LoadingSuivi = True
        End Sub

        Protected Sub EndLoadingSuivi()
            _LoadingSuivi = False
            _LoadedSuivis = True
        End Sub

        Protected Sub InternalSetSuivis(suivis As IList)
            _Suivis = suivis
        End Sub

        Public Sub AddSuivi(suivi As IEditHistoSuivi) Implements IEditHisto.AddSuivi
            Suivis.Add(suivi)
        End Sub

        ''' <summary>
        ''' Deletes the follow-up of that rank from the database, then saves the history and its
        ''' other follow-ups.
        ''' </summary>
        Public Function DeleteSuivi(rang As Byte) As Boolean
            Dim suivi As UpdatableDataEntity = Suivis.Cast(Of IEditHistoSuivi)().Where(Function(s) s.Rang = rang).Cast(Of UpdatableDataEntity)().FirstOrDefault()
            If suivi Is Nothing OrElse Not suivi.Delete() Then Return False
            Suivis.Remove(suivi)
            Return SaveToDatabase()
        End Function

#End Region

        Private Function SaveEdition() As Boolean Implements IEditHisto.SaveToDatabase
            Return SaveToDatabase()
        End Function

#Region "Verrou de l'état"

        ''' <summary>Until UnlockDataStateValue, changes keep the entity's state.</summary>
        Protected Function LockDateStateValue() As Guid
            If _DataStateLock <> Guid.Empty Then Return Guid.Empty
            _DataStateLock = Guid.NewGuid()
            Return _DataStateLock
        End Function

        Protected Sub UnlockDataStateValue(lockId As Guid)
            If lockId <> Guid.Empty AndAlso lockId = _DataStateLock Then _DataStateLock = Guid.Empty
        End Sub

        Protected Overrides Sub OnPropertyChanged(ParamArray propertyNames As String())
            If _DataStateLock <> Guid.Empty Then
                OnPropertyChangedWithKeepDatastate(propertyNames)
            Else
                MyBase.OnPropertyChanged(propertyNames)
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A follow-up of a SQL Server history: its rank, edition time and the reply awaited or
    ''' received.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHistoSuivi
        Inherits SqlServerUpdatableDataEntity
        Implements IEditHistoSuivi

        Private _CodeEditHisto As Int32
        Private _Rang As Byte
        Private _DateHeureEdition As DateTime
        Private _SuiviReponse As Boolean
        Private _CodeReponse As String
        Private _DateReponse As DateTime
        <NonSerialized()> Private _RangMaximum As Byte?

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_CodeEditHisto)
            writer.Write(_Rang)
            writer.WriteOptimized(_DateHeureEdition)
            writer.Write(_SuiviReponse)
            writer.WriteOptimized(_CodeReponse)
            writer.WriteOptimized(_DateReponse)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeEditHisto = reader.ReadOptimizedInt32()
            _Rang = reader.ReadByte()
            _DateHeureEdition = reader.ReadOptimizedDateTime()
            _SuiviReponse = reader.ReadBoolean()
            _CodeReponse = reader.ReadOptimizedString()
            _DateReponse = reader.ReadOptimizedDateTime()
        End Sub

        Private Sub SetValue(Of T)(ByRef field As T, value As T, name As String)
            If Object.Equals(field, value) Then Return
            OnPropertyChanging(name)
            field = value
            OnPropertyChanged(name)
        End Sub

        Public Property CodeEditHisto As Int32
            Get
                Return _CodeEditHisto
            End Get
            Set(value As Int32)
                SetValue(_CodeEditHisto, value, "CodeEditHisto")
            End Set
        End Property

        Public Property Rang As Byte Implements IEditHistoSuivi.Rang
            Get
                Return _Rang
            End Get
            Set(value As Byte)
                SetValue(_Rang, value, "Rang")
            End Set
        End Property

        Public Property DateHeureEdition As DateTime Implements IEditHistoSuivi.DateHeureEdition
            Get
                Return _DateHeureEdition
            End Get
            Set(value As DateTime)
                SetValue(_DateHeureEdition, value, "DateHeureEdition")
            End Set
        End Property

        Public Property SuiviReponse As Boolean Implements IEditHistoSuivi.SuiviReponse
            Get
                Return _SuiviReponse
            End Get
            Set(value As Boolean)
                SetValue(_SuiviReponse, value, "SuiviReponse")
            End Set
        End Property

        Public Property CodeReponse As String Implements IEditHistoSuivi.CodeReponse
            Get
                Return _CodeReponse
            End Get
            Set(value As String)
                SetValue(_CodeReponse, value, "CodeReponse")
            End Set
        End Property

        Public Property DateReponse As DateTime Implements IEditHistoSuivi.DateReponse
            Get
                Return _DateReponse
            End Get
            Set(value As DateTime)
                SetValue(_DateReponse, value, "DateReponse")
            End Set
        End Property

        ''' <summary>The highest rank stored for this history, read by LoadRangMaximum on first use.</summary>
        Public ReadOnly Property RangMaximum As Byte
            Get
                If Not _RangMaximum.HasValue Then _RangMaximum = LoadRangMaximum()
                Return _RangMaximum.Value
            End Get
        End Property

        Protected MustOverride Function LoadRangMaximum() As Byte

        Public Sub ForceReloadRangMaximum()
            _RangMaximum = Nothing
        End Sub

        Public ReadOnly Property EstDernierRang As Boolean Implements IEditHistoSuivi.EstDernierRang
            Get
                Return _Rang >= RangMaximum
            End Get
        End Property

        ''' <summary>Reopens this follow-up: the reply (or the reminder that closed it) is cancelled.</summary>
        Public Sub AnnulerRelanceReponseEdition()
            CodeReponse = String.Empty
            DateReponse = Date.MinValue
        End Sub

        ''' <summary>Reopens this follow-up and keeps awaiting its reply.</summary>
        Public Sub AnnulerRelanceReponseEditionSuivie()
            AnnulerRelanceReponseEdition()
            SuiviReponse = True
        End Sub

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} - Rang:{1}", _CodeEditHisto, _Rang)
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Suivi d'édition historisée"
            End Get
        End Property

    End Class

    ''' <summary>A history seen at one rank, read from a SQL Server view.</summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHistoView
        Inherits BaseEditHistoView

        Protected Sub New(editHisto As SqlServerBaseEditHisto, rang As Byte)
            CreateView(editHisto, rang)
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected ReadOnly Property InternalEditHisto As SqlServerBaseEditHisto
            Get
                Return CType(EditionHistorisee, SqlServerBaseEditHisto)
            End Get
        End Property

    End Class

End Namespace
