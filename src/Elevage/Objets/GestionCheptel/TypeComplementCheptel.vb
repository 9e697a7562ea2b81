' Defines a complement type that belongs to an organisme and is identified by a code with a label,
' plus a collection and a dictionary keyed by code. The entity reads its row with
' ref.sp_get_CHEP_TYPE_COMPLEMENT, fills its fields in FillEntityFromDataRow and saves through
' ref.Action_CHEP_TYPE_COMPLEMENT with a one-character mode. Validation and deletion query the
' database first. A new code must not already exist for the organisme, and a type that complements
' still use cannot be deleted. The collection loads every type or only those of one organisme, and
' the dictionary is built from the per-organisme collection.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports System.Security
Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Namespace Elevage.Objets.GestionCheptel

#Region "Classe TypeComplementCheptel"

    ''' <summary>
    ''' The base class supplies the authorization rules and the shared data access. This class adds
    ''' the code and label fields and the stored procedures that read, save, check and count them.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TypeComplementCheptel
        Inherits NewEdeLordarenUpdatableDataEntity

        Implements ICopyable(Of TypeComplementCheptel)

#Region "Champs privés"

        Private _IdTypeComplement As String
        Private _LibTypeComplement As String

#End Region ' Champs privés

#Region "Constructeurs"

        ''' <summary>
        ''' Starts an unsaved instance with an empty code and label. The four rules go, in order, to
        ''' the base display, add, modify and delete rule parameters: Administrateur for display and
        ''' Technicien for the other three.
        ''' </summary>
        Public Sub New()
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Technicien, RegleAutorisationEntite.Technicien, RegleAutorisationEntite.Technicien)
            _IdTypeComplement = String.Empty
            _LibTypeComplement = String.Empty
        End Sub

        ''' <summary>
        ''' Private; only Load calls it, always with row position 1 and the same four rules as the
        ''' public constructor.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Technicien, RegleAutorisationEntite.Technicien, RegleAutorisationEntite.Technicien, dRow, rowPosition)
        End Sub

#Region "Constructeur pour la sérialisation"

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

#End Region ' Constructeurs

#Region "Sérialisation binaire"

        ''' <summary>
        ''' Writes the base data first, then the code, then the label. InternalDeserializeOwnedData
        ''' reads them back in that same order, so a new field must be added at the same point in
        ''' both methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_IdTypeComplement)
            writer.WriteOptimized(_LibTypeComplement)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            MyBase.InternalDeserializeOwnedData(reader, context)

            _IdTypeComplement = reader.ReadOptimizedString
            _LibTypeComplement = reader.ReadOptimizedString

        End Sub

#End Region ' Sérialisation binaire

#Region "Méthodes métier"

#Region "CopyCore"

        ''' <summary>
        ''' Typed wrapper over CopyCore so callers get a TypeComplementCheptel without casting; the
        ''' CType holds as long as CopyCore returns an instance of this class.
        ''' </summary>
        Public Overloads Function Copy() As TypeComplementCheptel Implements ICopyable(Of TypeComplementCheptel).Copy
            Return CType(CopyCore(), TypeComplementCheptel)
        End Function

#End Region ' CopyCore

        ''' <summary>
        ''' Rereads the current row through the same ReadData lookup as Load, keyed by the current
        ''' code and organisme code; Load shows that this lookup can return Nothing.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(IdTypeComplement, CodeOrganisme)
            End Get
        End Property

        ''' <summary>
        ''' The caller's mode passes through unchanged as a single character, so the caller chooses
        ''' the procedure's action. The declared sizes are 1 for the mode, 10 for the code, 5 for
        ''' the organisme code and 100 for the label. ProcessEntityWithUpdateResults turns the query
        ''' result into the Boolean outcome.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim QryResult As QueryResult

            '//Création des paramètres.
            'Mode
            Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
            paramMODE.Value = FillParameter(mode)
            'Id
            Dim paramIdType As New SqlParameter("@IdTypeComplement", SqlDbType.VarChar, 10)
            paramIdType.Value = FillParameter(IdTypeComplement)
            'code organisme
            Dim paramCodeOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
            paramCodeOrga.Value = FillParameter(CodeOrganisme)
            'Libellé
            Dim paramLib As New SqlParameter("@LibTypeComplement", SqlDbType.VarChar, 100)
            paramLib.Value = FillParameter(LibelleTypeComplement)

            '//Exécution de la requête.
            QryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ref.Action_CHEP_TYPE_COMPLEMENT", paramMODE, paramIdType, paramCodeOrga, paramLib)
            Return ProcessEntityWithUpdateResults(QryResult)
        End Function

        ''' <summary>
        ''' Column names must match what the read procedures return. ToString turns a DBNull column
        ''' into an empty string, which OnValidating then rejects. The organisme code is written
        ''' through MyBase because the Shadows property on this class is read-only.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow)
            _IdTypeComplement = dRow.Item("IdTypeComplement").ToString
            MyBase.CodeOrganisme = dRow.Item("CdOrganisme").ToString
            _LibTypeComplement = dRow.Item("LibTypeComplement").ToString
        End Sub

        ''' <summary>
        ''' Checks run in a fixed order and stop at the first failure, each with its own warning:
        ''' organisme code, then code, then label, then uniqueness.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnValidating(e)

            If String.IsNullOrEmpty(CodeOrganisme) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code orgganisme propiétaire de ce type de complément est obligatoire !")
                e.Validated = False
                Return
            End If

            If String.IsNullOrEmpty(_IdTypeComplement) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code de ce type de complément est obligatoire !")
                e.Validated = False
                Return
            End If

            If String.IsNullOrEmpty(_LibTypeComplement) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de ce type de complément est obligatoire !")
                e.Validated = False
                Return
            End If

            ' Uniqueness is queried only while DataState is Insert, so updating an existing row
            ' never matches itself. The query uses Organisme, which must be set, otherwise
            ' IdExists throws ArgumentNullException.
            If Me.DataState = DataState.Insert AndAlso IdExists(Organisme, Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code '{0}' n'est pas valide car il est déjà utilisé dans une autre type de complément !", _IdTypeComplement)
                e.Validated = False
            End If

        End Sub

        ''' <summary>
        ''' Refuses with a message and returns False while complements still reference this type;
        ''' only then does the base deletion run and decide the result.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            If EstUtilise Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le type de complément '" & _IdTypeComplement & "' ne peut être supprimée car il y a des compléments rattachées !")
                Return False
            End If
            Return MyBase.Delete
        End Function

#Region "Identité métier"

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return IdTypeComplement
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Type de complement cheptel"
            End Get
        End Property

#End Region ' Identité métier

#End Region ' Méthodes métier

#Region "Propriétés métier"

        ''' <summary>
        ''' Assigning an equal value, including Nothing over Nothing, returns early, so no changing
        ''' or changed notification fires. LibelleTypeComplement follows the same rule.
        ''' </summary>
        Public Property IdTypeComplement As String
            Get
                Return _IdTypeComplement
            End Get
            Set(value As String)
                If Object.Equals(_IdTypeComplement, value) Then
                    Return
                End If
                OnPropertyChanging("IdTypeComplement")
                _IdTypeComplement = value
                OnPropertyChanged("IdTypeComplement")
            End Set
        End Property

        ''' <summary>
        ''' Shadows the base member so that, through this type, the organisme code is read-only;
        ''' FillEntityFromDataRow still writes it through MyBase.
        ''' </summary>
        Public Shadows ReadOnly Property CodeOrganisme As String
            Get
                Return MyBase.CodeOrganisme
            End Get
        End Property

        Public Overloads Property Organisme As Organisme
            Get
                Return MyBase.Organisme
            End Get
            Set(value As Organisme)
                MyBase.Organisme = value
            End Set
        End Property

        Public Property LibelleTypeComplement As String
            Get
                Return _LibTypeComplement
            End Get
            Set(value As String)
                If Object.Equals(_LibTypeComplement, value) Then
                    Return
                End If
                OnPropertyChanging("LibelleTypeComplement")
                _LibTypeComplement = value
                OnPropertyChanged("LibelleTypeComplement")
            End Set
        End Property

        ''' <summary>
        ''' Queries the database on every read; the result is True when
        ''' ref.sp_getused_CHEP_TYPE_COMPLEMENT counts more than zero uses for this organisme and
        ''' code.
        ''' </summary>
        Public ReadOnly Property EstUtilise As Boolean
            Get
                Return IsUsed(Organisme, Me)
            End Get
        End Property

#End Region

#Region "Méthodes métier"

        ''' <summary>
        ''' A Nothing cheptel fails here with ArgumentNullException before ComplementCheptel runs
        ''' any query; IsComplementActif follows the same rule.
        ''' </summary>
        Public Function GetComplementCount(chept As Cheptel, dt As DateOnly) As Integer
            ArgumentNullException.ThrowIfNull(chept)
            Return ComplementCheptel.GetCount(chept, Me, dt)
        End Function

        Public Function IsComplementActif(chept As Cheptel, dt As DateOnly) As Boolean
            ArgumentNullException.ThrowIfNull(chept)
            Return ComplementCheptel.IsActif(chept, Me, dt)
        End Function

#End Region ' Méthodes métier

#Region "Shared"

        ''' <summary>
        ''' The only single-row lookup, shared by Load and ReloadDataRow and keyed by code and
        ''' organisme code.
        ''' </summary>
        Private Shared Function ReadData(idTypeComplement As String, codeOrganisme As String) As DataRow
            Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ref.sp_get_CHEP_TYPE_COMPLEMENT",
                New SqlParameter("@IdTypeComplement", idTypeComplement),
                New SqlParameter("@CdOrganisme", codeOrganisme))
        End Function

        ''' <summary>
        ''' Returns Nothing instead of throwing when no row matches the code and organisme.
        ''' </summary>
        Public Shared Function Load(idTypeComplement As String, codeOrganisme As String) As TypeComplementCheptel
            Dim dRow As DataRow = ReadData(idTypeComplement, codeOrganisme)
            If dRow IsNot Nothing Then
                Return New TypeComplementCheptel(dRow, 1)
            End If
            Return Nothing
        End Function

        Public Shared Function IsUsed(orga As Organisme, typCompl As TypeComplementCheptel) As Boolean
            ArgumentNullException.ThrowIfNull(orga)
            ArgumentNullException.ThrowIfNull(typCompl)
            Return CInt(NewEdeDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "ref.sp_getused_CHEP_TYPE_COMPLEMENT",
                                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                                                                   New SqlParameter("@CdTypeComplement", typCompl.IdTypeComplement))) > 0
        End Function

        ''' <summary>
        ''' Follows the same pattern as IsUsed against ref.sp_getexists_CHEP_TYPE_COMPLEMENT: a
        ''' count above zero means the code is already taken for that organisme.
        ''' </summary>
        Public Shared Function IdExists(orga As Organisme, typCompl As TypeComplementCheptel) As Boolean
            ArgumentNullException.ThrowIfNull(orga)
            ArgumentNullException.ThrowIfNull(typCompl)
            Return CInt(NewEdeDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "ref.sp_getexists_CHEP_TYPE_COMPLEMENT",
                                                                   New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                                                                   New SqlParameter("@IdTypeComplement", typCompl.IdTypeComplement))) > 0
        End Function

#End Region ' Shared

    End Class

#End Region

#Region "Collection de TypeComplementCheptel"

    ''' <summary>
    ''' Instances come only from the NewInstance factories or the Load methods, because the
    ''' parameterless constructor is private.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TypeComplementCheptelCollection
        Inherits NewBaseEdeLordarenUpdatableDataEntityCollection(Of TypeComplementCheptel)

#Region "Constructeurs"

        Private Sub New()
        End Sub

#Region "Constructeur pour la sérialisation"

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

        Public Shared Function NewInstance() As TypeComplementCheptelCollection
            Return New TypeComplementCheptelCollection
        End Function

        ''' <summary>
        ''' Builds the collection from an existing sequence of entities through InitializeCollection
        ''' rather than from a database table.
        ''' </summary>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of TypeComplementCheptel)) As TypeComplementCheptelCollection
            Dim instance As TypeComplementCheptelCollection = NewInstance()
            instance.InitializeCollection(queryResult)
            Return instance
        End Function

#End Region ' Constructeurs

#Region "Shared"

        ''' <summary>
        ''' The Load and LoadOrganisme overloads differ only in whether a DataProcessingEventArgs
        ''' handler is passed; Nothing means no handler.
        ''' </summary>
        Public Shared Function Load() As TypeComplementCheptelCollection
            Return LoadAll(Nothing)
        End Function

        Public Shared Function Load(handler As EventHandler(Of DataProcessingEventArgs)) As TypeComplementCheptelCollection
            Return LoadAll(handler)
        End Function

        Public Shared Function LoadOrganisme(orga As Organisme) As TypeComplementCheptelCollection
            Return Load_Organisme(orga, Nothing)
        End Function

        Public Shared Function LoadOrganisme(orga As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As TypeComplementCheptelCollection
            Return Load_Organisme(orga, handler)
        End Function

        ''' <summary>
        ''' ConnectDataProcessingEvents and DisconnectDataProcessingEvents bracket the query with
        ''' the same collection, worker and handler. When GetDataTable returns Nothing, the method
        ''' returns Nothing rather than an empty collection, so callers must test for it.
        ''' </summary>
        Private Shared Function LoadAll(handler As EventHandler(Of DataProcessingEventArgs)) As TypeComplementCheptelCollection
            Dim dWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim coll As TypeComplementCheptelCollection = NewInstance()
            ConnectDataProcessingEvents(coll, dWorker, handler)
            Dim dt As DataTable = dWorker.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_CHEP_TYPE_COMPLEMENT_All")
            If dt Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(coll, dWorker, handler)
            Return coll
        End Function

        ''' <summary>
        ''' Works like LoadAll but filters by the organisme's IdOrganisme; a Nothing organisme
        ''' throws ArgumentNullException before any worker is created.
        ''' </summary>
        Private Shared Function Load_Organisme(orga As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As TypeComplementCheptelCollection
            ArgumentNullException.ThrowIfNull(orga)
            Dim dWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim coll As TypeComplementCheptelCollection = NewInstance()
            ConnectDataProcessingEvents(coll, dWorker, handler)
            Dim dt As DataTable = dWorker.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_CHEP_TYPE_COMPLEMENT_Organisme",
                                                       New SqlParameter("@CdOrganisme", orga.IdOrganisme))
            If dt Is Nothing Then
                coll = Nothing
            Else
                coll.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(coll, dWorker, handler)
            Return coll
        End Function

#End Region ' Shared

    End Class

#End Region

#Region "Dictionnaire de TypeComplementCheptel"

    ''' <summary>
    ''' Maps each code to its complement type; Load fills it with a single organisme's types.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TypeComplementCheptelDictionary
        Inherits Dictionary(Of String, TypeComplementCheptel)

#Region "Constructeurs"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Dictionary.Add throws ArgumentException on a duplicate code and ArgumentNullException on
        ''' a Nothing code. Keys use the default string comparer, so codes that differ only in case
        ''' are separate entries.
        ''' </summary>
        Public Sub New(queryResult As IEnumerable(Of TypeComplementCheptel))
            ArgumentNullException.ThrowIfNull(queryResult)
            For Each cpt As TypeComplementCheptel In queryResult
                Add(cpt.IdTypeComplement, cpt)
            Next
        End Sub

#Region "Constructeur pour la sérialisation"

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

#End Region ' Constructeurs

#Region "Accesseur Shared"

        ''' <summary>
        ''' LoadOrganisme can return Nothing when no table comes back; the constructor's null check
        ''' then throws ArgumentNullException instead of returning an empty dictionary.
        ''' </summary>
        Public Shared Function Load(orga As Organisme) As TypeComplementCheptelDictionary
            Return New TypeComplementCheptelDictionary(TypeComplementCheptelCollection.LoadOrganisme(orga))
        End Function

#End Region ' Accesseur Shared

    End Class

#End Region

End Namespace
