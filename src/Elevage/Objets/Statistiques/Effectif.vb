' Stores a count of one herd's cattle at a given date, split by category, along with one detail
' row per animal and in-memory groupings of those rows. Effectif owns an
' EffectifDetailBovinCollection that is loaded lazily from the database. Calculate fills that
' collection by querying movements for each category of the chosen extraction mode, checks the
' total against a herd-wide query, and saves everything inside one transaction. After a load or a
' calculation, FillCategorieCollections regroups the same detail objects into two
' EffectifDetailCategorieCollection lists: one for all animals and one only for animals whose
' entry cause is "P". Each entity writes its fields through the fast serializer in a fixed order,
' and its reader reads them back in the same order.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.Core.SerializationHelpers
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.GestionCheptel
Imports Lordaren.Elevage.Objets.References
Imports Lordaren.InterServices.Objets
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient
Imports Lordaren.Core.Data
Imports GallaTor.Data
Imports GallaTor.DateAndTime
Imports System.Data
Imports System.Runtime.CompilerServices

Namespace Elevage.Objets.Statistiques
    ''' <summary>
    ''' A saved computation identified by IdEffectif. In practice it is also found by herd number,
    ''' count date and extraction mode, as in the three-argument Load.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class Effectif
        Inherits NewEdeUpdatableDataEntity
        Implements GallaTor.Objets.Core.ICopyable(Of Effectif)
        Implements GallaTor.UI.Core.ITiersInformation

        ' Variables membres
        Private _Cheptel As Cheptel
        ''' <summary>
        ''' Kept in step with _Cheptel. The NumeroCheptel setter and FillEntityFromDataRow each
        ''' derive one field from the other, and IdentifiantTiers and InternalSaveEntityToDatabase
        ''' read this number.
        ''' </summary>
        Private _NumeroCheptel As IdentifiantTiers
        Private _DtEffectif As DateOnly
        ''' <summary>
        ''' The default value means no calculation has completed. Calculate sets it to 1/1/1950 for
        ''' a new record and to the current time on success. LibelleDateExtraction treats both the
        ''' default and 1/1/1950 as blank.
        ''' </summary>
        Private _DtExtraction As Date
        ''' <summary>
        ''' Set from Mvt.DateChargementFichier only on a successful calculation. A new record is
        ''' first saved with 1/1/1950 here.
        ''' </summary>
        Private _DtMajFichierSource As DateOnly
        ''' <summary>
        ''' Mirrors _ModeExtraction.IdModeExtraction. Both mode setters reassign the two fields
        ''' together, and this code is the value sent to the database.
        ''' </summary>
        Private _CdModeExtraction As String
        Private _ModeExtraction As ModeExtractionEffectif

        ' Relations
        Private _Loaded_Bovins As Boolean
        ''' <summary>
        ''' Filled by LoadRelatedBovins on first access through Bovins. _Loaded_Bovins says whether
        ''' the current value came from the database; setting it to False forces a reload on the
        ''' next access.
        ''' </summary>
        Private _Bovins As EffectifDetailBovinCollection
        Private _Loaded_AdhesionsCfg As Boolean
        ''' <summary>
        ''' Loaded on demand from the herd. It can stay Nothing while no herd is set.
        ''' </summary>
        Private _AdhesionsCfg As AdhesionCfgCollection

        ''' <summary>
        ''' Both groupings are rebuilt from Bovins by FillCategorieCollections and are never saved.
        ''' The pension grouping holds a subset of the animals in the full grouping.
        ''' </summary>
        Private _ColCategorieTout As EffectifDetailCategorieCollection
        Private _ColCategoriePensionUniquement As EffectifDetailCategorieCollection

        ''' <summary>
        ''' True only while Calculate runs, so NombreBovinsLibelle can show a placeholder instead of
        ''' a count.
        ''' </summary>
        Private _CalculRunning As Boolean

        ''' <summary>
        ''' Creates empty groupings so that HasPension and the Decompte properties work on a fresh
        ''' instance before any load.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _ColCategorieTout = EffectifDetailCategorieCollection.NewInstance()
            _ColCategoriePensionUniquement = EffectifDetailCategorieCollection.NewInstance()
        End Sub

        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)

        End Sub

        ''' <summary>
        ''' The write order here must match InternalDeserializeOwnedData field for field. A new
        ''' field has to be added at the same position in both methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)

            writer.WriteObject(_Cheptel)
            writer.WriteObject(_NumeroCheptel)
            writer.WriteOptimized(_DtEffectif)
            writer.WriteOptimized(_DtExtraction)
            writer.WriteOptimized(_DtMajFichierSource)
            writer.WriteOptimized(_CdModeExtraction)
            writer.WriteObject(_ModeExtraction)

            ' Each loaded flag is written next to its collection, so a deserialized copy does not
            ' reload data that was already loaded.
            writer.Write(_Loaded_Bovins)
            writer.WriteObject(_Bovins)

            writer.Write(_Loaded_AdhesionsCfg)
            writer.WriteObject(_AdhesionsCfg)


            writer.WriteObject(_ColCategorieTout)
            writer.WriteObject(_ColCategoriePensionUniquement)

            writer.Write(_CalculRunning)
        End Sub

        ''' <summary>
        ''' Reads the fields in exactly the order InternalSerializeOwnedData wrote them. If the
        ''' orders differ, a DirectCast meets the wrong object type and throws.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                _Cheptel = DirectCast(.ReadObject(), Cheptel)
                _NumeroCheptel = DirectCast(.ReadObject(), IdentifiantTiers)
                _DtEffectif = .ReadOptimizedDateOnly()
                _DtExtraction = .ReadOptimizedDateTime()
                _DtMajFichierSource = .ReadOptimizedDateOnly()
                _CdModeExtraction = .ReadOptimizedString()
                _ModeExtraction = DirectCast(.ReadObject(), ModeExtractionEffectif)


                _Loaded_Bovins = .ReadBoolean()
                _Bovins = DirectCast(.ReadObject(), EffectifDetailBovinCollection)

                _Loaded_AdhesionsCfg = .ReadBoolean()
                _AdhesionsCfg = DirectCast(.ReadObject(), AdhesionCfgCollection)


                _ColCategorieTout = DirectCast(.ReadObject(), EffectifDetailCategorieCollection)
                _ColCategoriePensionUniquement = DirectCast(.ReadObject(), EffectifDetailCategorieCollection)

                _CalculRunning = .ReadBoolean()

            End With
        End Sub

        Public Overloads Function Copy() As Effectif Implements ICopyable(Of Effectif).Copy
            Return DirectCast(CopyCore(), Effectif)
        End Function

        ''' <summary>
        ''' The ITiersInformation members delegate to the herd and return an empty string when no
        ''' herd is set, so displays never receive Nothing.
        ''' </summary>
        Public ReadOnly Property DenominationTiers() As String Implements ITiersInformation.DenominationTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.DenominationTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers() As String Implements ITiersInformation.DenominationCourteTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.DenominationCourteTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CommuneTiers() As String Implements ITiersInformation.CommuneTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.Commune
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the stored number rather than the herd, so it still returns a value when
        ''' FillEntityFromDataRow found no herd for that number.
        ''' </summary>
        Public ReadOnly Property IdentifiantTiers() As String Implements ITiersInformation.IdentifiantTiers
            Get
                If _NumeroCheptel IsNot Nothing Then
                    Return _NumeroCheptel.Numero
                Else
                    Return String.Empty
                End If
            End Get
        End Property


        ''' <summary>
        ''' Lets the base class fetch this record again by its key.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(Me.IdEffectif)
            End Get
        End Property

        ''' <summary>
        ''' Builds the entity from a database row. The herd number gets the "FR" country prefix, the
        ''' herd and the extraction mode are looked up by code, and both loaded flags are cleared.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow)
            MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("IDEffectif"), Int32))

            _NumeroCheptel = New IdentifiantCheptel("FR", dRow("NumCheptel").ToString)
            ' The herd is read from the database on every row fill. A number with no matching herd
            ' leaves _Cheptel Nothing while _NumeroCheptel stays set.
            _Cheptel = Cheptel.Load(New IdentifiantCheptel(_NumeroCheptel))

            _DtEffectif = DateOnlyHelper.FromDB(dRow, "DtEffectif")
            _DtMajFichierSource = DateOnlyHelper.FromDB(dRow, "DtMajFichierSource")
            _DtExtraction = CType(dRow("DtExtraction"), DateTime)
            _ModeExtraction = ModeExtractionEffectif.Load(dRow("CdModeExtraction").ToString)
            ' If the mode code matches nothing, _ModeExtraction becomes Nothing and
            ' _CdModeExtraction keeps its previous value.
            If _ModeExtraction IsNot Nothing Then _CdModeExtraction = _ModeExtraction.IdModeExtraction

            _Loaded_Bovins = False
            _Loaded_AdhesionsCfg = False

            ' FillCategorieCollections reads Bovins, and _Loaded_Bovins was just cleared, so
            ' reading an Effectif also reads all its detail rows and regroups them.
            Me.FillCategorieCollections()

        End Sub


        ''' <summary>
        ''' Runs after this record is inserted, once the new key exists. Each detail not pending
        ''' deletion receives that key as CodeEffectif and is saved individually. The first failed
        ''' save returns False, and the remaining details are not saved.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            For Each det As EffectifDetailBovin In Bovins
                If det.DataState <> DataState.DeletedNotPersistent Then
                    det.CodeEffectif = Me.IdEffectif
                    If Not det.SaveToDatabase() Then
                        Return False
                    End If
                End If
            Next

            Return MyBase.DependanceUpdateAfterAdding()
        End Function

        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Checks _Loaded_Bovins first so that updating the header does not trigger a lazy load
            ' of the details. Only a loaded, dirty collection is saved.
            If _Loaded_Bovins AndAlso Bovins IsNot Nothing AndAlso Bovins.IsDirty AndAlso Not Bovins.SaveToDatabase() Then
                Return False
            End If

            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' Unlike the modify hook, this reads Bovins and may load it. Details marked deleted by
            ' Delete can then be persisted before the header row is removed.
            If Bovins IsNot Nothing AndAlso Bovins.IsDirty AndAlso Not Bovins.SaveToDatabase() Then
                Return False
            End If

            Return MyBase.DependanceUpdateBeforeDeleting()
        End Function


        ''' <summary>
        ''' Sends every header field to one stored procedure, and the single-character mode selects
        ''' the action. _NumeroCheptel must be set. OnValidating ensures this indirectly by
        ''' requiring a herd, since the NumeroCheptel setter keeps the herd and the number in step.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
            paramMODE.Value = FillParameter(mode)
            Dim paramId As New SqlParameter("@IDEffectif", SqlDbType.Int)
            paramId.Value = FillParameter(MyBase.DatabasePrimaryKeyValue)
            Dim paramNumCheptel As New SqlParameter("@NumCheptel", SqlDbType.Char, 8)
            paramNumCheptel.Value = FillParameter(_NumeroCheptel.Numero)
            Dim paramDtEffectif As New SqlParameter("@DtEffectif", SqlDbType.Date)
            paramDtEffectif.Value = FillParameter(_DtEffectif)
            Dim paramDtMaj As New SqlParameter("@DtMajFichierSource", SqlDbType.Date)
            paramDtMaj.Value = FillParameter(_DtMajFichierSource)
            Dim paramDtExtraction As New SqlParameter("@DtExtraction", SqlDbType.DateTime)
            paramDtExtraction.Value = FillParameter(_DtExtraction)
            Dim paramCdMode As New SqlParameter("@CdModeExtraction", SqlDbType.VarChar, 10)
            paramCdMode.Value = FillParameter(_CdModeExtraction)

            Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "stats.Action_EFF_PAR_CATEGORIE", paramMODE, paramId, paramNumCheptel, paramDtEffectif, paramDtMaj, paramDtExtraction, paramCdMode))
        End Function

        ''' <summary>
        ''' Stops at the first failure when the herd or the count date is unset; a missing mode is
        ''' checked last. A DateOnly equal to Nothing is its default value, which counts as unset.
        ''' </summary>
        Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnValidating(e)

            ' V�rifier tous les champs NOT NULL
            If _Cheptel Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un cheptel doit �tre d�fini pour ce calcul d'effectif !")
                e.Validated = False
                Return
            End If

            If _DtEffectif = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date d'effectif doit �tre d�finie pour ce calcul d'effectif !")
                e.Validated = False
                Return
            End If

            If _ModeExtraction Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un mode de calcul doit �tre d�fini pour ce calcul d'effectif !")
                e.Validated = False
            End If
        End Sub


        ''' <summary>
        ''' Marks every detail row deleted before the base delete runs, so the details are handled
        ''' by the same delete as the header.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            'first delete detail bovin
            Me.Bovins.DeleteAll()
            Return MyBase.Delete
        End Function

        ''' <summary>
        ''' The key as invariant number text; for example, key 42 gives "42".
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return IdEffectif.ToNumberInvariantString
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Effectif calcul�"
            End Get
        End Property


        Public ReadOnly Property IdEffectif() As Int32
            Get
                Return CType(MyBase.DatabasePrimaryKeyValue, Int32)
            End Get
        End Property

        Public ReadOnly Property Cheptel() As Cheptel
            Get
                Return _Cheptel
            End Get
        End Property

        ''' <summary>
        ''' Setting a number loads the herd and then stores the number read back from it, so an
        ''' unknown number leaves both the herd and the number Nothing. Adhesions are flagged for
        ''' reload because they depend on the herd. Change notifications name Cheptel and
        ''' CheptelNomEleveur.
        ''' </summary>
        Public Property NumeroCheptel() As IdentifiantTiers
            Get
                Return _NumeroCheptel
            End Get
            Set(ByVal value As IdentifiantTiers)
                If Not Object.Equals(_NumeroCheptel, value) Then
                    OnPropertyChanging("Cheptel", "CheptelNomEleveur")
                    _Cheptel = Cheptel.Load(New IdentifiantCheptel(value))
                    _NumeroCheptel = If(_Cheptel Is Nothing, Nothing, _Cheptel.NumeroCheptel)
                    _Loaded_AdhesionsCfg = False
                    OnPropertyChanged("Cheptel", "CheptelNomEleveur")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shows only the first adhesion's formatted number. No herd or no adhesions gives an empty
        ''' string. Reading this property may trigger LoadAdhesionsCfg.
        ''' </summary>
        Public ReadOnly Property NumeroCfgFormatted() As String
            Get
                If AdhesionsCfg Is Nothing Then
                    Return String.Empty
                ElseIf AdhesionsCfg.Count <> 0 Then
                    Return AdhesionsCfg.Item(0).NumeroCfgFormatted
                Else
                    Return String.Empty
                End If
            End Get
        End Property


        Public ReadOnly Property ComptableFormatted() As String
            Get
                If AdhesionsCfg Is Nothing Then
                    Return String.Empty
                ElseIf AdhesionsCfg.Count <> 0 Then
                    Return AdhesionsCfg.Item(0).ComptableFormatted
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CheptelNomEleveur() As String
            Get
                If _Cheptel IsNot Nothing Then
                    Return _Cheptel.Denomination
                Else
                    ' Pas de client, cha�ne vide. Ne devrait pas arriver.
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date setters raise change events only when the value actually differs, comparing
        ''' boxed values with Object.Equals.
        ''' </summary>
        Public Property DateEffectif() As DateOnly
            Get
                Return _DtEffectif
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtEffectif, value) Then
                    OnPropertyChanging("DateEffectif")
                    _DtEffectif = value
                    OnPropertyChanged("DateEffectif")
                End If
            End Set
        End Property

        Public Property DateExtraction() As Date
            Get
                Return _DtExtraction
            End Get
            Set(ByVal value As Date)
                If Not Object.Equals(_DtExtraction, value) Then
                    OnPropertyChanging("DateExtraction")
                    _DtExtraction = value
                    OnPropertyChanged("DateExtraction")
                End If
            End Set
        End Property

        Public Property DateMajFichierSource() As DateOnly
            Get
                Return _DtMajFichierSource
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtMajFichierSource, value) Then
                    OnPropertyChanging("DateMajFichierSource")
                    _DtMajFichierSource = value
                    OnPropertyChanged("DateMajFichierSource")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Blank for both the unset default and the 1/1/1950 placeholder. Otherwise it shows the
        ''' short date followed by the long time, both in the current culture.
        ''' </summary>
        Public ReadOnly Property LibelleDateExtraction() As String
            Get
                If _DtExtraction = Nothing Or _DtExtraction = #1/1/1950# Then
                    Return String.Empty
                Else
                    Return _DtExtraction.ToShortDateString & " " & _DtExtraction.ToLongTimeString
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleDateMajFichierSource() As String
            Get
                If _DtMajFichierSource = Nothing Or _DtMajFichierSource = New DateOnly(1950, 1, 1) Then
                    Return String.Empty
                Else
                    Return _DtMajFichierSource.ToShortDateString()
                End If
            End Get
        End Property


        ''' <summary>
        ''' Keeps the code field in step: a Nothing mode gives an empty code. The three mode-related
        ''' properties are notified together.
        ''' </summary>
        Public Property ModeExtraction() As ModeExtractionEffectif
            Get
                Return _ModeExtraction
            End Get
            Set(ByVal value As ModeExtractionEffectif)
                If Not Object.Equals(_ModeExtraction, value) Then
                    OnPropertyChanging("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                    _ModeExtraction = value
                    _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                    OnPropertyChanged("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                End If
            End Set
        End Property


        ''' <summary>
        ''' Resolves the code through ModeExtractionEffectif.Load and stores the loaded object's own
        ''' id. An unknown code such as "X" therefore ends with mode Nothing and an empty code.
        ''' Because the stored code then differs from "X", setting "X" again repeats the lookup.
        ''' </summary>
        Public Property CodeModeExtraction() As String
            Get
                Return _CdModeExtraction
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_CdModeExtraction, value) Then
                    OnPropertyChanging("CodeModeExtraction", "ModeExtraction", "ModeExtractionLibelle")
                    _ModeExtraction = ModeExtractionEffectif.Load(value)
                    _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                    OnPropertyChanged("CodeModeExtraction", "ModeExtraction", "ModeExtractionLibelle")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The numeros cfg
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AdhesionsCfg() As AdhesionCfgCollection
            Get
                Call LoadAdhesionsCfg()
                Return _AdhesionsCfg
            End Get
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

        ''' <summary>
        ''' Once loaded, this never returns Nothing, because LoadRelatedBovins falls back to an
        ''' empty collection.
        ''' </summary>
        Public ReadOnly Property Bovins() As EffectifDetailBovinCollection
            Get
                Call LoadRelatedBovins()
                Return _Bovins
            End Get
        End Property

        ''' <summary>
        ''' Counting goes through Bovins, so reading this may load the details.
        ''' </summary>
        Public ReadOnly Property NombreBovins() As Integer
            Get
                Return Bovins.Count
            End Get
        End Property

        ''' <summary>
        ''' Empty while the extraction date is still the default, "Calc..." while Calculate runs,
        ''' and otherwise the detail count as invariant text. The 1/1/1950 placeholder does not
        ''' blank it.
        ''' </summary>
        Public ReadOnly Property NombreBovinsLibelle() As String
            Get
                If _DtExtraction = Nothing Then
                    Return String.Empty
                Else
                    If _CalculRunning Then
                        Return "Calc..."
                    Else
                        Return NombreBovins.ToNumberInvariantString
                    End If

                End If
            End Get
        End Property


        Public ReadOnly Property DecompteTout() As EffectifDetailCategorieCollection
            Get
                Return _ColCategorieTout
            End Get
        End Property

        Public ReadOnly Property DecomptePensionUniquement() As EffectifDetailCategorieCollection
            Get
                Return _ColCategoriePensionUniquement
            End Get
        End Property


        ''' <summary>
        ''' True when the last FillCategorieCollections grouped at least one animal with entry cause
        ''' "P".
        ''' </summary>
        Public ReadOnly Property HasPension() As Boolean
            Get
                Return _ColCategoriePensionUniquement.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' The handler is removed from the old collection before it is replaced. The discarded list
        ''' then stops raising Bovins changes on this entity, and the new list is subscribed only
        ''' once.
        ''' </summary>
        Private Sub LoadRelatedBovins()
            If Not _Loaded_Bovins Then
                If _Bovins IsNot Nothing Then
                    RemoveHandler _Bovins.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                End If
                Me._Bovins = EffectifDetailBovinCollection.Load(Me)
                ' Load returns Nothing when the query yields no table. Substituting an empty
                ' collection keeps callers free of null checks.
                If Me._Bovins Is Nothing Then Me._Bovins = EffectifDetailBovinCollection.NewInstance()
                AddHandler Me._Bovins.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                Me._Loaded_Bovins = True
            End If

        End Sub


        ''' <summary>
        ''' Leaves the flag False when there is no herd, so the load is tried again once a herd is
        ''' set.
        ''' </summary>
        Private Sub LoadAdhesionsCfg()

            If Me.Cheptel IsNot Nothing AndAlso Not Me._Loaded_AdhesionsCfg Then
                ' Deja charge ?
                Me._AdhesionsCfg = AdhesionCfgCollection.Load(Me.Cheptel)
                Me._Loaded_AdhesionsCfg = True
            End If


        End Sub

        ''' <summary>
        ''' Recomputes the detail rows inside one transaction. The steps are: validate, insert the
        ''' header if it is new, delete the old details, add one detail per movement for each
        ''' category of the mode, check the total, then save and commit. A failed save or a total
        ''' mismatch rolls back. Both outcomes then reload the header, rebuild the groupings and
        ''' reset _CalculRunning.
        ''' </summary>
        Public Sub Calculate()
            'List les categories presentes dans cet effectif

            If Not Me.Validate() Then
                UserMessage.MessageCritical("Calcul de l'effectif par categorie", "Le calcul n'est pas possible pour cet �l�ment car il manque des informations !")
                Exit Sub
            End If

            _CalculRunning = True
            ' The matching OnPropertyChanged("NombreBovins") is raised only on the success path.
            Me.OnPropertyChanging("NombreBovins")

            Call Me.BeginTransaction()
            ' Detail rows must carry the header key, so a new header is saved first with the
            ' 1/1/1950 placeholder dates. It is then reloaded from the row just written through
            ' ReloadDataRow.
            If Me.DataState = DataState.NewNotPersistent Then 'on sauvegarde les infos de l'effectif
                'RG08'
                _DtExtraction = #1/1/1950#
                _DtMajFichierSource = New DateOnly(1950, 1, 1)

                If Not Me.SaveToDatabase() Then
                    GoTo Undo
                Else
                    Me.Reload()
                End If
            End If


            ' Supprimer les bovins de cet effectif
            If Me.Bovins IsNot Nothing Then
                ' DeleteAll marks the existing details deleted. The header save then persists
                ' those deletions through DependanceUpdateBeforeModifying, because the collection
                ' is loaded and dirty.
                Me.Bovins.DeleteAll()
                If Not Me.SaveToDatabase() Then
                    GoTo Undo
                End If
                ' Clearing the flag makes the next access to Bovins reload from the database,
                ' which now returns an empty set. The new rows are therefore added to a fresh
                ' collection.
                Me._Loaded_Bovins = False
            End If

            Dim tout As Integer = 0
            ' Lancer la ou les queries, ajouter a la collection des bovins

            'Calcul de la  repartition dans les categories
            'Detail : Ajoute � l�'effectif calcul� tout les bovins pr�sents ET les sorties dites propres entre le d�but et la date d�demand�e
            For Each cat As CategorieEffectif In CategorieEffectifCollection.Load(_ModeExtraction)
                Dim mouvements As Lordaren.Elevage.Objets.Arsoe.MvtCollection
                mouvements = Lordaren.Elevage.Objets.Arsoe.MvtCollection.LoadFromCheptelGroupeAge(_Cheptel, _DtEffectif, cat.TypeProduction, cat.Sexe, cat.TypeBovin, cat.LimiteAgeDebut, cat.LimiteAgeFin)
                If mouvements IsNot Nothing AndAlso mouvements.Count > 0 Then
                    For Each bov As Lordaren.Elevage.Objets.Arsoe.Mvt In mouvements
                        Dim Effbovin As New EffectifDetailBovin
                        Effbovin.CodeEffectif = Me.IdEffectif
                        Effbovin.NumeroBovin = bov.NumeroBovin
                        Effbovin.CauseEntree = bov.CauseEntree.Code
                        Effbovin.CodeCategorie = cat.IdCategorie
                        ' tout counts every row added across all categories. For example, 12 rows
                        ' from one category and 8 from another give 20.
                        tout = tout + 1
                        Me.Bovins.Add(Effbovin)
                    Next
                End If
            Next

            'on verifie la coherence avec le calcul global , il doit ya avoir le meme nombre de bovins
            Dim toutesCategories As MvtCollection
            ' on doit obtenir le nombre de bovin au total present avant la date de calcul, ainsi que le nombre de bovin a la date de sortie sans compteSortiePresente
            toutesCategories = MvtCollection.LoadFromCheptel(_Cheptel, _DtEffectif)
            ' A missing result counts as zero animals.
            If toutesCategories Is Nothing Then toutesCategories = MvtCollection.NewInstance
            ' With tout = 20 and 21 movements found herd-wide, the message reports 20 and 21.
            ' Control then falls through to Undo, so none of the computed rows are kept.
            If tout <> toutesCategories.Count Then
                UserMessage.MessageCritical("Calcul de l'effectif par categorie", "Pour le cheptel {2}, le calcul effectu� (Total : {0}) est incoh�rent avec le nombre de bovins totaux pr�sents au {3} (Total : {1}) !", tout, toutesCategories.Count, _Cheptel.FormattedNumeroTiers, _DtEffectif.ToShortDateString)
            Else
                ' The source file date and the extraction time (local time from DateTime.Now) are
                ' stamped only when the totals agree.
                Me._DtMajFichierSource = Lordaren.Elevage.Objets.Arsoe.Mvt.DateChargementFichier
                Me._DtExtraction = DateTime.Now
                Me.OnPropertyChanged("NombreBovins")

                ' This save also writes the new detail rows through
                ' DependanceUpdateBeforeModifying, since Bovins is loaded and dirty.
                If Me.SaveToDatabase() Then
                    Call Me.CommitTransaction()
                    GoTo Exit_Sub
                Else
                    GoTo Undo
                End If
            End If

' Reached after a failed save or a total mismatch; execution then continues into Exit_Sub.
Undo:
            Call Me.RollbackTransaction()

Exit_Sub:
            ' Reloading and regrouping rebuild the view from the database, whether the transaction
            ' committed or rolled back.
            Me.Reload()
            Me.FillCategorieCollections()

            _CalculRunning = False

        End Sub

        ''' <summary>
        ''' Refreshes the linked Bovin of every detail in Bovins and in both groupings. After
        ''' FillCategorieCollections, the groupings hold the same detail objects as Bovins.
        ''' </summary>
        Public Sub ForceLoadBovinsFromDatabase()

            For Each effBov As EffectifDetailBovin In Bovins
                effBov.ForceLoadBovinFromDatabase()
            Next

            For Each effCat As EffectifDetailCategorie In _ColCategorieTout
                effCat.ForceLoadBovinsFromDatabase()
            Next

            For Each effCat As EffectifDetailCategorie In _ColCategoriePensionUniquement
                effCat.ForceLoadBovinsFromDatabase()
            Next


        End Sub

        ''' <summary>
        ''' Rebuilds both groupings from scratch. Details are sorted by CodeCategorie so each
        ''' category forms one contiguous run, and a new group starts whenever the code changes.
        ''' Example: categories 3, 1, 3 with causes "A", "A", "P" sort to 1, 3, 3. The full grouping
        ''' becomes [1: 1 bovin, 3: 2 bovins] and the pension grouping [3: 1 bovin].
        ''' </summary>
        Private Sub FillCategorieCollections()
            _ColCategorieTout = EffectifDetailCategorieCollection.NewInstance()
            _ColCategoriePensionUniquement = EffectifDetailCategorieCollection.NewInstance()

            Dim lastCat As EffectifDetailCategorie = Nothing
            Dim lastCatPension As EffectifDetailCategorie = Nothing


            ' The sort is needed because the code only compares each detail with the previous
            ' group. Unsorted input would start a second group for a category that appears again
            ' later.
            For Each effBovin As EffectifDetailBovin In Bovins.OrderBy(Function(bov) bov.CodeCategorie)

                ' la categorie existe t elle ?
                If lastCat Is Nothing OrElse lastCat.CodeCategorie <> effBovin.CodeCategorie Then
                    ' A new group takes its computation and category codes from the first bovin
                    ' added to it.
                    lastCat = _ColCategorieTout.AddNew
                End If

                'ajoute le bovin a la categorie de l'effectif
                lastCat.AddBovin(effBovin)

                'ajoute le bovin a la categorie de pension uniquement 
                If effBovin.CauseEntree = "P" Then
                    ' la categorie existe t elle ?
                    If lastCatPension Is Nothing OrElse lastCatPension.CodeCategorie <> effBovin.CodeCategorie Then
                        lastCatPension = _ColCategoriePensionUniquement.AddNew
                    End If

                    'ajoute le bovin a la categorie de l'effectif
                    lastCatPension.AddBovin(effBovin)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Forwards list changes of the detail collection as a Bovins property change. During a
        ''' synchronisation update, the base helper's variant that keeps the data state is used
        ''' instead.
        ''' </summary>
        Private Sub HandleSubCollectionsListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            If sender Is _Bovins Then
                If NewEdeUpdatableDataEntity.GetElementIsProcessingMajSync(e) Then
                    MyBase.OnPropertyChangedWithKeepDatastate("Bovins")
                Else
                    MyBase.OnPropertyChanged("Bovins")
                End If
            End If
        End Sub


#Region "Data access methods"
        ''' <summary>
        ''' Fetches one header row by key, or Nothing when none exists.
        ''' </summary>
        Private Shared Function ReadData(ByVal idEffectif As Int32) As DataRow
            Dim worker As SqlServerWorker = NewEdeDataWorker.NewInstance()
            Return worker.GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_Id", New SqlParameter("@IdEffectif", idEffectif))
        End Function

        ''' <summary>
        ''' Returns Nothing for an unknown key; a found row is built through the private row
        ''' constructor.
        ''' </summary>
        Public Shared Function Load(ByVal idEffectif As Int32) As Effectif
            Dim data As DataRow = ReadData(idEffectif)
            If data IsNot Nothing Then
                Return New Effectif(data, 1)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function Load(ByVal chept As Cheptel, ByVal dtEffectif As DateOnly, ByVal mode As String) As Effectif
            ArgumentNullException.ThrowIfNull(chept)
            Return Load(chept.NumeroCheptel, dtEffectif, mode)
        End Function

        ''' <summary>
        ''' Finds the computation for one herd number, count date and mode code, or returns Nothing
        ''' when none exists.
        ''' </summary>
        Public Shared Function Load(ByVal numeroCheptel As IdentifiantCheptel, ByVal dtEffectif As DateOnly, ByVal mode As String) As Effectif
            ArgumentNullException.ThrowIfNull(numeroCheptel)
            Dim worker As SqlServerWorker = NewEdeDataWorker.NewInstance()
            Dim data As DataRow = worker.GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_CheptelDateMode", New SqlParameter("@NumCheptel", numeroCheptel.Numero), New SqlParameter("@DtEffectif", dtEffectif), New SqlParameter("@CdModeExtraction", mode))
            If data IsNot Nothing Then
                Return New Effectif(data, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class

#Region " EffectifCollection (col_EFF_PAR_CATEGORIE) "

	''' <summary>
	''' List of computation headers for one herd, filled from one stored procedure.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifCollection
		Inherits NewBaseEdeUpdatableDataEntityCollection(Of Effectif)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifCollection
			Return New EffectifCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of Effectif)) As EffectifCollection
			Dim myCol As EffectifCollection = EffectifCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

#Region " Load "

		Public Overloads Shared Function Load(chept As Cheptel) As EffectifCollection
			ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
			Return InternalLoad(chept.NumeroCheptel, Nothing)
		End Function

		Public Overloads Shared Function Load(chept As Cheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection
			ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
			Return InternalLoad(chept.NumeroCheptel, handler)
		End Function

		Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel) As EffectifCollection
			ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
			Return InternalLoad(numeroCheptel, Nothing)
		End Function

		Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection
			ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
			Return InternalLoad(numeroCheptel, handler)
		End Function

		''' <summary>
		''' Connects the optional progress handler to the worker for the duration of the query. A
		''' missing table yields Nothing rather than an empty collection.
		''' </summary>
		Private Overloads Shared Function InternalLoad(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection

			Dim myWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
			Dim myCol As EffectifCollection = EffectifCollection.NewInstance()

			ConnectDataProcessingEvents(myCol, myWorker, handler)

			Dim myDT As DataTable = myWorker.GetDataTable(handler, CommandType.StoredProcedure, "stats.sp_getcol_EFF_PAR_CATEGORIE;",
				New SqlParameter("@NumCheptel", numeroCheptel.Numero))

			If myDT Is Nothing Then
				myCol = Nothing

			Else
				myCol.Fill(True, myDT)

			End If

			DisconnectDataProcessingEvents(myCol, myWorker, handler)

			Return myCol

		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailBovin (EFF_PAR_CATEGORIE_DETAIL) "

	''' <summary>
	''' One animal counted in a computation: the header key, the animal identifier, the entry cause
	''' and the category. The linked Bovin record is loaded only when a display property needs it.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailBovin
		Inherits NewEdeUpdatableDataEntity
		Implements ICopyable(Of EffectifDetailBovin)

		Public Sub New()
			MyBase.New()
		End Sub

		Private Sub New(dRow As DataRow, rowPosition As Integer)
			MyBase.New(dRow, rowPosition)
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		''' <summary>
		''' The write order must match InternalDeserializeOwnedData.
		''' </summary>
		Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
			ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

			MyBase.InternalSerializeOwnedData(writer, context)

			writer.WriteOptimized(_CdEffectif)
			writer.WriteObject(_NumBovin)
			writer.WriteOptimized(_CauseEntree)
			writer.WriteOptimized(_CdCategorie)
			writer.WriteObject(_Categorie)

			writer.Write(_Loaded_Bovin)
			writer.WriteObject(_Bovin)

		End Sub

		Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
			ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

			MyBase.InternalDeserializeOwnedData(reader, context)

			With reader
				_CdEffectif = .ReadOptimizedInt32()
				_NumBovin = DirectCast(.ReadObject(), IdentifiantBovin)
				_CauseEntree = .ReadOptimizedString()
				_CdCategorie = .ReadOptimizedInt32()
				_Categorie = DirectCast(.ReadObject(), CategorieEffectif)

				_Loaded_Bovin = reader.ReadBoolean()
				_Bovin = DirectCast(.ReadObject(), Bovin)
			End With

		End Sub

#End Region

		Public Shadows Function Copy() As EffectifDetailBovin Implements ICopyable(Of EffectifDetailBovin).Copy
			Return DirectCast(CopyCore(), EffectifDetailBovin)
		End Function

#Region " Méthodes redéfinies de base de données "

		Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
			Get
				Return ReadData(IdEffectifDetail)
			End Get
		End Property

		''' <summary>
		''' Builds the animal identifier from the country and number columns, and resolves the
		''' category object from its code at load time.
		''' </summary>
		Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)

			ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

			MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("IDEffectifDetail"), Integer))

			_CdEffectif = CType(dRow("CdEffectif"), Integer)
			_NumBovin = New IdentifiantBovin(dRow("CpBovin").ToString(), dRow("NumBovin").ToString())
			_CauseEntree = dRow("CauseEntree").ToString()

			_CdCategorie = CType(dRow("CdCategorie"), Integer)
			_Categorie = CategorieEffectif.GetCategorieEffectif(_CdCategorie)

		End Sub

		''' <summary>
		''' Splits the identifier into a 2-character country code and a number for the procedure.
		''' _NumBovin must be set, which OnValidating requires.
		''' </summary>
		Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
			Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
			paramMODE.Value = FillParameter(mode)
			Dim paramId As New SqlParameter("@IDEffectifDetail", SqlDbType.Int)
			paramId.Value = FillParameter(MyBase.DatabasePrimaryKeyValue)
			Dim paramCdEffectif As New SqlParameter("@CdEffectif", SqlDbType.Int)
			paramCdEffectif.Value = FillParameter(_CdEffectif)
			Dim paramCpBovin As New SqlParameter("@CpBovin", SqlDbType.Char, 2)
			paramCpBovin.Value = FillParameter(_NumBovin.CodePays)
			Dim paramNumBovin As New SqlParameter("@NumBovin", SqlDbType.VarChar, 12)
			paramNumBovin.Value = FillParameter(_NumBovin.Numero)
			Dim paramCause As New SqlParameter("@CauseEntree", SqlDbType.Char, 1)
			paramCause.Value = FillParameter(_CauseEntree)
			Dim paramCdCategorie As New SqlParameter("@CdCategorie", SqlDbType.Int)
			paramCdCategorie.Value = FillParameter(_CdCategorie)

			Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "stats.Action_EFF_PAR_CATEGORIE_DETAIL", paramMODE, paramId, paramCdEffectif, paramCpBovin, paramNumBovin, paramCause, paramCdCategorie))
		End Function

		''' <summary>
		''' Checks the identifier, the entry cause and the category, in that order, and reports only
		''' the first failure. A category code of 0 means unset.
		''' </summary>
		Protected Overrides Sub OnValidating(e As ValidatingEventArgs)

			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnValidating(e)

			' Identifiant du bovin
			If _NumBovin Is Nothing OrElse Not _NumBovin.IsValid Then
				MessageWarning(WarnTitleSaisieIncomplete, "L'identification du bovin est obligatoire et doit être valide !")
				e.Validated = False
				Return
			End If

			' Cause de l'entrée
			If String.IsNullOrEmpty(_CauseEntree) Then
				MessageWarning(WarnTitleSaisieIncomplete, "La cause d'entrée du bovin est obligatoire !")
				e.Validated = False
				Return
			End If

			' Catégorie
			If _CdCategorie = 0 Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le code de la catégorie est obligatoire !")
				e.Validated = False
				Return
			End If

		End Sub

		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				Return IdEffectifDetail.ToNumberInvariantString
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier As String
			Get
				Return "Effectif calculé (détail)"
			End Get
		End Property

#End Region

#Region " ID de l'effectif calculé "

		Public ReadOnly Property IdEffectifDetail() As Integer
			Get
				Return CType(MyBase.DatabasePrimaryKeyValue, Integer)
			End Get
		End Property

#End Region

#Region " Code effectif "

		Private _CdEffectif As Integer

		Public Property CodeEffectif() As Integer
			Get
				Return _CdEffectif
			End Get
			Set(value As Integer)
				If Not Object.Equals(_CdEffectif, value) Then
					MyBase.OnPropertyChanging("CodeEffectif")
					_CdEffectif = value
					MyBase.OnPropertyChanged("CodeEffectif")
				End If
			End Set
		End Property

#End Region

#Region " Bovin "

		Private _NumBovin As IdentifiantBovin

		Public Property NumeroBovin() As IdentifiantBovin
			Get
				Return _NumBovin
			End Get
			Set(value As IdentifiantBovin)
				If Not Object.Equals(_NumBovin, value) Then
					' Changing the animal clears _Loaded_Bovin so that every Bovin-derived
					' property fetches again, and all of those properties are notified.
					MyBase.OnPropertyChanging("NumeroBovin", "NumBovinFormatted", "BovinSexe", "BovinDateNaissance", "BovinTypeRacialPere", "BovinTypeRacialMere", "BovinTypeRacialSujet")
					_NumBovin = value
					_Loaded_Bovin = False
					MyBase.OnPropertyChanged("NumeroBovin", "NumBovinFormatted", "BovinSexe", "BovinDateNaissance", "BovinTypeRacialPere", "BovinTypeRacialMere", "BovinTypeRacialSujet")
				End If
			End Set
		End Property

		Public ReadOnly Property NumBovinFormatted As String
			Get
				Return If(_NumBovin IsNot Nothing, _NumBovin.IdentifiantBovinFormatted, String.Empty)
			End Get
		End Property

#Region " Bovin (pour références étendues) "

		''' <summary>
		''' The flag stays True even when the lookup found nothing, so a missing animal is not
		''' queried again on every property read.
		''' </summary>
		Private _Loaded_Bovin As Boolean
		Private _Bovin As Bovin

		Public ReadOnly Property BovinSexe As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				' The first character of the sex value's text, or empty when no animal was found.
				Return If(_Bovin IsNot Nothing, _Bovin.Sexe.ToString.Substring(0, 1), String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinDateNaissance As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				' Returns Nothing, not an empty string, when the animal is missing, unlike the
				' neighbouring properties.
				Return If(_Bovin IsNot Nothing, _Bovin.DateNaissance.ToShortDateString, Nothing)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialPere As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialPereIpg IsNot Nothing, _Bovin.TypeRacialPereIpg.CodeRace, String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialMere As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialMereIpg IsNot Nothing, _Bovin.TypeRacialMereIpg.CodeRace, String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialSujet As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialSujet IsNot Nothing, _Bovin.TypeRacialSujet.CodeRace, String.Empty)
			End Get
		End Property

		''' <summary>
		''' Always queries. The getters call it only while the flag is False.
		''' </summary>
		Private Sub LoadBovin()
			_Bovin = Bovin.Load(_NumBovin)
			_Loaded_Bovin = True
		End Sub

		''' <summary>
		''' Queries again regardless of the flag, picking up changes made to the animal since the
		''' last read.
		''' </summary>
		Public Sub ForceLoadBovinFromDatabase()
			LoadBovin()
		End Sub

#End Region

#End Region

#Region " Cause de l'entrée "

		Private _CauseEntree As String

		Public Property CauseEntree() As String
			Get
				Return _CauseEntree
			End Get
			Set(value As String)
				If Not Object.Equals(_CauseEntree, value) Then
					MyBase.OnPropertyChanging("CauseEntree")
					_CauseEntree = value
					MyBase.OnPropertyChanged("CauseEntree")
				End If
			End Set
		End Property

#End Region

#Region " Catégorie "

		Private _CdCategorie As Integer
		Private _Categorie As CategorieEffectif

		Public Property CodeCategorie() As Integer
			Get
				Return _CdCategorie
			End Get
			Set(value As Integer)
				If Not Object.Equals(_CdCategorie, value) Then
					' The category object is looked up again on every code change, so Categorie
					' and the name properties follow the code.
					MyBase.OnPropertyChanging("CodeCategorie", "Categorie", "CategorieNomCourt", "CategorieNomLong")
					_CdCategorie = value
					_Categorie = CategorieEffectif.GetCategorieEffectif(_CdCategorie)
					MyBase.OnPropertyChanged("CodeCategorie", "Categorie", "CategorieNomCourt", "CategorieNomLong")
				End If
			End Set
		End Property

		Public ReadOnly Property Categorie() As CategorieEffectif
			Get
				Return _Categorie
			End Get
		End Property

		Public ReadOnly Property CategorieNomCourt() As String
			Get
				' Shows a marker text when the code matches no known category.
				Return If(_Categorie IsNot Nothing, _Categorie.NomCourt, "## ERROR ##")
			End Get
		End Property

		Public ReadOnly Property CategorieNomLong() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomLong, "## ERROR ##")
			End Get
		End Property

#End Region

#Region " Load "

		Private Shared Function ReadData(idEffectifDetail As Integer) As DataRow
			Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_DETAIL",
				New SqlParameter("@IDEffectifDetail", idEffectifDetail))
		End Function

		''' <summary>
		''' Returns Nothing for an unknown key.
		''' </summary>
		Public Shared Function Load(idEffectifDetail As Integer) As EffectifDetailBovin
			Dim dRow As DataRow = ReadData(idEffectifDetail)
			If dRow IsNot Nothing Then
				Return New EffectifDetailBovin(dRow, 1)
			End If
			Return Nothing
		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailBovinCollection (col_EFF_PAR_CATEGORIE_DETAIL) "

	''' <summary>
	''' The detail rows of one header, loaded by that header's key.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailBovinCollection
		Inherits NewBaseEdeUpdatableDataEntityCollection(Of EffectifDetailBovin)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifDetailBovinCollection
			Return New EffectifDetailBovinCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of EffectifDetailBovin)) As EffectifDetailBovinCollection
			Dim myCol As EffectifDetailBovinCollection = EffectifDetailBovinCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

#Region " Load "

		Public Overloads Shared Function Load(eff As Effectif) As EffectifDetailBovinCollection
			Return InternalLoad(eff, Nothing)
		End Function

		Public Overloads Shared Function Load(eff As Effectif, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifDetailBovinCollection
			Return InternalLoad(eff, handler)
		End Function

		''' <summary>
		''' The query uses eff.IdEffectif. A missing table gives Nothing, which LoadRelatedBovins
		''' replaces with an empty collection.
		''' </summary>
		Private Overloads Shared Function InternalLoad(eff As Effectif, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifDetailBovinCollection

			ArgumentNullException.ThrowIfNull(eff, NameOf(eff))

			Dim myWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
			Dim myCol As EffectifDetailBovinCollection = EffectifDetailBovinCollection.NewInstance()

			ConnectDataProcessingEvents(myCol, myWorker, handler)

			Dim myDT As DataTable = myWorker.GetDataTable(handler, CommandType.StoredProcedure, "stats.sp_getcol_EFF_PAR_CATEGORIE_DETAIL",
				New SqlParameter("@CdEffectif", eff.IdEffectif))

			If myDT Is Nothing Then
				myCol = Nothing

			Else
				myCol.Fill(True, myDT)

			End If

			DisconnectDataProcessingEvents(myCol, myWorker, handler)

			Return myCol

		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailCategorie "

#Region " EffectifDetailCategorie "

	''' <summary>
	''' In-memory group of detail rows that share one computation and one category; it is never
	''' saved. Its Bovins list is read-only outside AddBovin.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailCategorie
		Inherits BaseEntity
		Implements ICopyable(Of EffectifDetailCategorie)

		Public Sub New()
			MyBase.New()

			_Bovins = EffectifDetailBovinCollection.NewInstance()
			' Read-only so that callers cannot add rows that skip AddBovin's consistency checks.
			_Bovins.LectureSeule = True

		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
			ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

			MyBase.InternalSerializeOwnedData(writer, context)

			writer.WriteOptimized(_CdEffectif)
			writer.WriteObject(_Bovins)
			writer.WriteOptimized(_CdCategorie)
			writer.WriteObject(_Categorie)
		End Sub

		Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
			ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

			MyBase.InternalDeserializeOwnedData(reader, context)

			With reader
				_CdEffectif = .ReadOptimizedInt32()
				_Bovins = DirectCast(.ReadObject(), EffectifDetailBovinCollection)
				_CdCategorie = .ReadOptimizedInt32()
				_Categorie = DirectCast(.ReadObject, CategorieEffectif)
			End With

		End Sub

#End Region

		Public Shadows Function Copy() As EffectifDetailCategorie Implements ICopyable(Of EffectifDetailCategorie).Copy
			Return DirectCast(CopyCore(), EffectifDetailCategorie)
		End Function

		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				' Before the first AddBovin the code is 0 and the identity is "[Vide]".
				' Afterwards, computation 12 with category 3 gives "12-3".
				If _CdEffectif = Nothing Then Return "[Vide]"
				Return _CdEffectif.ToNumberInvariantString & "-" & _CdCategorie.ToNumberInvariantString
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier As String
			Get
				Return "Catégories d'effectif calculées"
			End Get
		End Property

#Region " Code effectif "

		Private _CdEffectif As Integer

		Public ReadOnly Property CodeEffectif() As Integer
			Get
				Return _CdEffectif
			End Get
		End Property

#End Region

#Region " Bovins de la catégorie "

		Private _Bovins As EffectifDetailBovinCollection

		Public ReadOnly Property NombreBovins As Integer
			Get
				Return _Bovins.Count
			End Get
		End Property

		Public ReadOnly Property Bovins As EffectifDetailBovinCollection
			Get
				Return _Bovins
			End Get
		End Property

		''' <summary>
		''' The first bovin fixes the group's computation and category. Every later bovin must match
		''' both, or an InvalidOperationException is thrown before the bovin is added.
		''' </summary>
		Public Sub AddBovin(bov As EffectifDetailBovin)

			ArgumentNullException.ThrowIfNull(bov, NameOf(bov))

			If _Bovins.Count > 0 Then
				' - Contrôle de cohérence : même calcul
				' - Contrôle de cohérence : même catégorie
				If _CdEffectif <> bov.CodeEffectif Then
					Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("Le bovin '{0}' ne peut être ajouté à cette catégorie car il ne fait pas partie du même calcul d'effectif.", bov.NumeroBovin.ToString()))
				End If
				If _CdCategorie <> bov.CodeCategorie Then
					Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("Le bovin '{0}' ne peut être ajouté à cette catégorie car il ne fait pas partie de la même catégorie.", bov.NumeroBovin.ToString()))
				End If
			Else
				' Premier bovin ajouté, remonter le code catégorie
				MyBase.OnPropertyChanging("CodeCategorie", "CodeEffectif", "Categorie", "CategorieNomCourt", "CategorieNomLong", "IdentiteEntiteMetier")
				_CdEffectif = bov.CodeEffectif
				_CdCategorie = bov.CodeCategorie
				_Categorie = bov.Categorie
				MyBase.OnPropertyChanged("CodeCategorie", "CodeEffectif", "Categorie", "CategorieNomCourt", "CategorieNomLong", "IdentiteEntiteMetier")
			End If

			MyBase.OnPropertyChanging("NombreBovins", "Bovins")
			' The read-only lock is lifted just for this one Add and set again immediately after.
			_Bovins.LectureSeule = False
			_Bovins.Add(bov)
			_Bovins.LectureSeule = True
			MyBase.OnPropertyChanged("NombreBovins", "Bovins")

		End Sub

		''' <summary>
		''' Refreshes the Bovin link of each detail in this group.
		''' </summary>
		Public Sub ForceLoadBovinsFromDatabase()
			For Each itcEffDetBov As EffectifDetailBovin In _Bovins
				itcEffDetBov.ForceLoadBovinFromDatabase()
			Next
		End Sub

#End Region

#Region " Catégorie "

		Private _CdCategorie As Integer
		Private _Categorie As CategorieEffectif

		Public ReadOnly Property CodeCategorie() As Integer
			Get
				Return _CdCategorie
			End Get
		End Property

		Public ReadOnly Property Categorie() As CategorieEffectif
			Get
				Return _Categorie
			End Get
		End Property

		Public ReadOnly Property CategorieNomCourt() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomCourt, "## ERROR ##")
			End Get
		End Property

		Public ReadOnly Property CategorieNomLong() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomLong, "## ERROR ##")
			End Get
		End Property

#End Region

	End Class

#End Region

#Region " EffectifDetailCategorieCollection "

	''' <summary>
	''' Grouping collection that allows one group per category code.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailCategorieCollection
		Inherits BaseEntityCollection(Of EffectifDetailCategorie)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " Méthodes pour usage de collection d'entités métier "

		''' <summary>
		''' Equality here is by CodeCategorie alone, not by reference, so two groups that are both
		''' still at code 0 count as the same.
		''' </summary>
		Public Overloads Function Contains(effCat As EffectifDetailCategorie) As Boolean

			ArgumentNullException.ThrowIfNull(effCat, NameOf(effCat))

			For Each itc As EffectifDetailCategorie In MyBase.Items
				If itc.CodeCategorie = effCat.CodeCategorie Then Return True
			Next

			' Non trouvé
			Return False

		End Function

#End Region

		''' <summary>
		''' Throws InvalidOperationException when a group with the same category code is already
		''' present, before the base insert runs.
		''' </summary>
		Protected Overrides Sub InsertItem(index As Integer, item As EffectifDetailCategorie)

			ArgumentNullException.ThrowIfNull(item, NameOf(item))

			If Me.Contains(item) Then
				Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("La collection possède déjà une catégorie d'effectif n°{0}", item.CodeCategorie.ToNumberInvariantString()))
			End If

			MyBase.InsertItem(index, item)

		End Sub

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifDetailCategorieCollection
			Return New EffectifDetailCategorieCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of EffectifDetailCategorie)) As EffectifDetailCategorieCollection
			Dim myCol As EffectifDetailCategorieCollection = EffectifDetailCategorieCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

	End Class

#End Region

#End Region

End Namespace
