' Represents one rendering establishment as a database entity keyed by an identifier string. It
' holds a herd identifier, activity start and end dates, contact strings, and two child
' collections of documents and communes that load on demand. Rows come from stored procedures and
' are mapped by FillEntityFromDataRow. InternalSaveEntityToDatabase sends every field to one
' stored procedure with a one-character mode, and the Dependance* hooks then save the child
' collections. Custom binary serialization writes and reads fields in one fixed order. A shared
' dictionary caches all establishments by identifier; it is loaded lazily and dropped after each
' successful save so the next lookup reloads it.
Imports System.Diagnostics.CodeAnalysis

Imports SqlClient = Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Belterex

Namespace Elevage.Objets.References

    ''' <summary>
    ''' The class is NotInheritable, so CopyCore and the serialization constructors only ever have
    ''' to produce instances of this exact type, which the typed Copy cast depends on.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class EquarissageEtablissement
        Inherits NewEdeUpdatableDataEntity
        Implements ICopyable(Of EquarissageEtablissement)

#Region " Champs "
        ''' <summary>
        ''' Can be Nothing: LibelleNumeroCheptel and Cheptel test for that, OnValidating rejects it,
        ''' and saving reads CodePays and Numero from it.
        ''' </summary>
        Private _NumCheptel As IdentifiantCheptel
        Private _DtDebutActivite As Date
        ''' <summary>
        ''' Date.MinValue, the default Date value that VB's Nothing compares equal to, stands for
        ''' "no end date": a NULL column is mapped to it and OnValidating skips the end-before-start
        ''' check for it.
        ''' </summary>
        Private _DtFinActivite As Date
        Private _NumServeurVocal As String
        Private _NumAssistance As String
        Private _SiteWeb As String
        Private _NomResponsable As String
        Private _TelResponsable As String
        Private _MailResponsable As String
        Private _Notes As String
        Private _NomEtablissement As String

        ''' <summary>
        ''' Tells "not loaded yet" apart from a loaded collection; FillEntityFromDataRow clears it
        ''' so a refilled entity fetches its documents again on next access.
        ''' </summary>
        Private _Loaded_Documents As Boolean
        Private _Documents As EquarissageDocumentCollection

        ''' <summary>
        ''' Same role as _Loaded_Documents, for the communes collection.
        ''' </summary>
        Private _Loaded_Communes As Boolean
        Private _Communes As EquarissageCommuneCollection
#End Region

#Region " Constructeur(s) "
        ' Valeurs d'initialisation
        Public Sub New(ByVal idEtabEquarissage As String)
            ' Both Nothing and an empty string are rejected, so an instance built here always has
            ' a non-empty primary key.
            If String.IsNullOrEmpty(idEtabEquarissage) Then
                Throw New ArgumentException("L'identifiant de l'établissement d'équarissage ne peut être vide.")
            End If

            ' The key lives in the base class; IdEtablissementEquarissage reads it back and every
            ' stored procedure call uses it.
            SetObjectDatabasePrimaryKeyValue(idEtabEquarissage)
        End Sub

        ' Initialisation pour le datareader 
        <SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        ' Initialisation pour la désérialisation
        <SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub
#End Region

#Region " Sérialisation / DeSerialisation "
        ''' <summary>
        ''' The base data is written first, then the fields in a fixed order that
        ''' InternalDeserializeOwnedData must read identically; a field added here without the same
        ''' position there shifts every value read after it.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(
                            writer As SerializationWriter,
                             context As Object
                        )
            ' Validation des paramètres 
            If writer Is Nothing Then Throw New ArgumentNullException("writer")

            ' Appel de la classe parent pour la sérialisation
            MyBase.InternalSerializeOwnedData(writer, context)

            ' Sérialisation optimisée des valeurs
            writer.WriteObject(_NumCheptel)
            writer.WriteOptimized(_DtDebutActivite)
            writer.WriteOptimized(_DtFinActivite)
            writer.WriteOptimized(_NumServeurVocal)
            writer.WriteOptimized(_NumAssistance)
            writer.WriteOptimized(_SiteWeb)
            writer.WriteOptimized(_NomResponsable)
            writer.WriteOptimized(_TelResponsable)
            writer.WriteOptimized(_MailResponsable)
            writer.WriteOptimized(_Notes)
            writer.WriteOptimized(_NomEtablissement)

            ' Each loaded flag is written right before its collection, so a deserialized instance
            ' keeps what it already loaded, and an unloaded collection still loads lazily on first
            ' access.
            writer.Write(_Loaded_Documents)
            writer.WriteObject(_Documents)

            writer.Write(_Loaded_Communes)
            writer.WriteObject(_Communes)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(
                            ByVal reader As SerializationReader,
                             context As Object
                        )
            ' Validation des paramètres 
            If reader Is Nothing Then Throw New ArgumentNullException("reader")

            ' Appel de la classe parent pour la désérialisation
            MyBase.InternalDeserializeOwnedData(reader, context)

            ' The With block reads the values in write order; each Read* call must match the type
            ' of the Write* call at the same position, for example WriteOptimized(Date) with
            ' ReadOptimizedDateTime.
            With reader
                ' Lecture des valeurs dans l'ordre où elles ont été écrites
                _NumCheptel = DirectCast(.ReadObject(), IdentifiantCheptel)
                _DtDebutActivite = .ReadOptimizedDateTime()
                _DtFinActivite = .ReadOptimizedDateTime()
                _NumServeurVocal = .ReadOptimizedString()
                _NumAssistance = .ReadOptimizedString()
                _SiteWeb = .ReadOptimizedString()
                _NomResponsable = .ReadOptimizedString()
                _TelResponsable = .ReadOptimizedString()
                _MailResponsable = .ReadOptimizedString()
                _Notes = .ReadOptimizedString()
                _NomEtablissement = .ReadOptimizedString()

                _Loaded_Documents = .ReadBoolean()
                _Documents = DirectCast(.ReadObject(), EquarissageDocumentCollection)

                _Loaded_Communes = .ReadBoolean()
                _Communes = DirectCast(.ReadObject(), EquarissageCommuneCollection)
            End With
        End Sub
#End Region

#Region " Copie "
        ''' <summary>
        ''' Shadows the base Copy to return the concrete type; the DirectCast holds because the
        ''' class cannot be inherited.
        ''' </summary>
        Public Shadows Function Copy() As EquarissageEtablissement Implements ICopyable(Of EquarissageEtablissement).Copy
            Return DirectCast(CopyCore(), EquarissageEtablissement)
        End Function
#End Region

#Region " Persistance des données "
        ''' <summary>
        ''' Used when the base class needs fresh data: it fetches the row again by the current key
        ''' through ReadData.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(IdEtablissementEquarissage)
            End Get
        End Property

        ''' <summary>
        ''' The mode value is passed straight through as a one-character parameter, so one stored
        ''' procedure handles whichever operation the base class requests.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' Création de la commande et des paramètres
            Dim paramMode As New SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1)
            Dim res As QueryResult

            ' Sizes and types declare the procedure's inputs; the herd identifier is split into a
            ' two-character country code and an eight-character number, the same CpCheptel and
            ' Cheptel columns that FillEntityFromDataRow joins back into an IdentifiantCheptel.
            Dim paramId As New SqlClient.SqlParameter("@IdEtabEquarissage", SqlDbType.VarChar, 10)
            Dim paramCodePays As New SqlClient.SqlParameter("@CpCheptel", SqlDbType.Char, 2)
            Dim paramNumeroTiers As New SqlClient.SqlParameter("@Cheptel", SqlDbType.Char, 8)
            Dim paramDtDebutActivite As New SqlClient.SqlParameter("@DtDebutActivite", SqlDbType.DateTime)
            Dim paramDtFinActivite As New SqlClient.SqlParameter("@DtFinActivite", SqlDbType.DateTime)
            Dim paramNumServeurVocal As New SqlClient.SqlParameter("@NumServeurVocal", SqlDbType.VarChar, 20)
            Dim paramNumAssistance As New SqlClient.SqlParameter("@NumAssistance", SqlDbType.VarChar, 20)
            Dim paramSiteWeb As New SqlClient.SqlParameter("@SiteWeb", SqlDbType.VarChar, 100)
            Dim paramNomResponsable As New SqlClient.SqlParameter("@NomResponsable", SqlDbType.VarChar, 100)
            Dim paramTelResponsable As New SqlClient.SqlParameter("@TelResponsable", SqlDbType.VarChar, 20)
            Dim paramMailResponsable As New SqlClient.SqlParameter("@MailResponsable", SqlDbType.VarChar, 50)
            Dim paramNotes As New SqlClient.SqlParameter("@Notes", SqlDbType.VarChar, 1000)
            Dim paramNomEtablissement As New SqlClient.SqlParameter("@NomEtablissement", SqlDbType.VarChar, 30)

            ' Every value, including the mode, goes through the inherited FillParameter before it
            ' is assigned, so all parameters are converted the same way.
            paramMode.Value = FillParameter(mode)

            paramId.Value = FillParameter(IdEtablissementEquarissage)
            paramCodePays.Value = FillParameter(NumeroCheptel.CodePays)
            paramNumeroTiers.Value = FillParameter(NumeroCheptel.Numero)
            paramDtDebutActivite.Value = FillParameter(DateDebutActivite)
            paramDtFinActivite.Value = FillParameter(DateFinActivite)
            paramNumServeurVocal.Value = FillParameter(NumeroServeurVocal)
            paramNumAssistance.Value = FillParameter(NumeroAssistance)
            paramSiteWeb.Value = FillParameter(SiteWeb)
            paramNomResponsable.Value = FillParameter(NomResponsable)
            paramTelResponsable.Value = FillParameter(TelephoneResponsable)
            paramMailResponsable.Value = FillParameter(MailResponsable)
            paramNotes.Value = FillParameter(Notes)
            paramNomEtablissement.Value = FillParameter(NomEtablissement)

            ' On success the shared dictionary is cleared so the next GetEtablissementEquarissage
            ' or EtablissementEquarissageExists reloads every establishment, including this saved
            ' one.
            res = ExecuteNonQuery(
                    CommandType.StoredProcedure,
                    "ref.Action_EQUA_ETABLISSEMENT",
                    paramMode,
                    paramId,
                    paramCodePays,
                    paramNumeroTiers,
                    paramDtDebutActivite,
                    paramDtFinActivite,
                    paramNumServeurVocal,
                    paramNumAssistance,
                    paramSiteWeb,
                    paramNomResponsable,
                    paramTelResponsable,
                    paramMailResponsable,
                    paramNotes,
                    paramNomEtablissement
                )

            ' Si la mise à jour s'est produite on met à jour les données
            If res.Success Then
                ' Mise à jour de la collection statique 
                ResetDictionary()
            End If
            ' The result is passed on whether or not the call succeeded, so
            ' ProcessEntityWithUpdateResults decides the method's return value.
            Return ProcessEntityWithUpdateResults(res)
        End Function

        ''' <summary>
        ''' Nullable text columns become String.Empty and a NULL end date becomes Date.MinValue.
        ''' DtDebutActivite has no null test, so a NULL there makes CDate throw
        ''' InvalidCastException.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")

            ' The key is taken from the row first, so IdEtablissementEquarissage is valid for
            ' everything that runs afterwards.
            SetObjectDatabasePrimaryKeyValue(dRow.Item("IdEtabEquarissage").ToString())

            ' Initialisation des propriétés de l'objet
            _NumCheptel = New IdentifiantCheptel(dRow.Item("CpCheptel").ToString(), dRow.Item("Cheptel").ToString())
            _DtDebutActivite = CDate(dRow.Item("DtDebutActivite"))
            _DtFinActivite = If(dRow.IsNull("DtFinActivite"), Date.MinValue, CDate(dRow.Item("DtFinActivite")))
            _NumServeurVocal = If(dRow.IsNull("NumServeurVocal"), String.Empty, dRow.Item("NumServeurVocal").ToString())
            _NumAssistance = If(dRow.IsNull("NumAssistance"), String.Empty, dRow.Item("NumAssistance").ToString())
            _SiteWeb = If(dRow.IsNull("SiteWeb"), String.Empty, dRow.Item("SiteWeb").ToString())
            _NomResponsable = If(dRow.IsNull("NomResponsable"), String.Empty, dRow.Item("NomResponsable").ToString())
            _TelResponsable = If(dRow.IsNull("TelResponsable"), String.Empty, dRow.Item("TelResponsable").ToString())
            _MailResponsable = If(dRow.IsNull("MailResponsable"), String.Empty, dRow.Item("MailResponsable").ToString())
            _Notes = If(dRow.IsNull("Notes"), String.Empty, dRow.Item("Notes").ToString())
            ' No null test here, but a NULL still becomes an empty string because DBNull.ToString
            ' returns String.Empty, which OnValidating then rejects.
            _NomEtablissement = dRow.Item("NomEtablissement").ToString()

            ' Any previously loaded child collections are now ignored and will be reloaded from
            ' the database for the new data on next access.
            _Loaded_Documents = False
            _Loaded_Communes = False
        End Sub

        ''' <summary>
        ''' The checks run in a fixed order and stop at the first failure with one warning; the
        ''' database coherence query runs only after every local check has passed.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            If (e Is Nothing) Then Throw New ArgumentNullException("e")

            MyBase.OnValidating(e)

            ' Vérifications  des valeurs obligatoires
            If String.IsNullOrEmpty(IdEtablissementEquarissage) Then
                ' Reached only for an empty key: a Nothing key reads as "N/A" through
                ' IdEtablissementEquarissage and passes this test.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'identifiant de l'établissement d'équarissage est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            If (NumeroCheptel Is Nothing) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numéro de cheptel de l'établissement d'équarissage est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Comparing a Date with Nothing compares it with Date.MinValue, so an unset start date
            ' fails here.
            If (DateDebutActivite = Nothing) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début d'activité de l'établissement d'équarissage est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            If String.IsNullOrEmpty(NomEtablissement) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'identifiant de l'établissement d'équarissage est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' With a start on the 10th and an end on the 5th of the same month, the second part is
            ' true and validation fails; an end of Date.MinValue fails the first part and skips
            ' the check.
            If (DateFinActivite <> Nothing) AndAlso (DateFinActivite < DateDebutActivite) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin d'activité ne peut être inférieure à la date de début d'activité")
                e.Validated = False
                Exit Sub
            End If

            ' The current identifier and both dates go to a stored procedure; a count above zero
            ' means attached communes or documents fall outside this period.
            If EstIncoherent(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de cet établissement d'équarissage est incompatible avec les communes ou les documents qui lui sont rattachés !")
                e.Validated = False
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' After an insert, each non-deleted child is saved one at a time. The first failure
        ''' returns False at once and leaves the children saved before it in place.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            ' Sauvegarde séquentielle des documents
            For Each doc As EquarissageDocument In Documents
                If doc.DataState <> DataState.Deleted Then
                    ' Each child carries the establishment identifier, so it is copied onto the
                    ' child before that child is saved.
                    doc.CodeEtablissementEquarissage = IdEtablissementEquarissage

                    If Not doc.SaveToDatabase() Then
                        Return False
                    End If
                End If
            Next

            ' Sauvegarde séquentielle des communes
            For Each commune As EquarissageCommune In Communes
                If commune.DataState <> DataState.Deleted Then
                    commune.CodeEtablissementEquarissage = IdEtablissementEquarissage

                    If Not commune.SaveToDatabase() Then
                        Return False
                    End If
                End If
            Next

            ' Mise à jour des revisions
            Return MyBase.DependanceUpdateAfterAdding
        End Function

        ''' <summary>
        ''' The loaded flag is tested first, and AndAlso short-circuits, so the Documents and
        ''' Communes getters never start a database load here; only collections already loaded and
        ''' dirty are saved, each as a whole.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Sauvegarde des documents
            If _Loaded_Documents AndAlso Me.Documents IsNot Nothing AndAlso Me.Documents.IsDirty Then
                If Not Me.Documents.SaveToDatabase() Then
                    Return False
                End If
            End If

            ' Sauvegarde des communes
            If _Loaded_Communes AndAlso Me.Communes IsNot Nothing AndAlso Me.Communes.IsDirty Then
                If Not Me.Communes.SaveToDatabase() Then
                    Return False
                End If
            End If

            ' Reached only when both collection saves succeeded or were not needed.
            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        ''' <summary>
        ''' IsUsed runs a query first; if any dependent rows exist, a critical message names the
        ''' identifier and the deletion is refused without calling the base Delete.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' Si l'objet est utilisé, il ne peut pas être supprimé
            If EstUtilise Then
                UserMessage.MessageCritical(
                    WarnTitleSuppressionImpossible,
                    "L'établissement d'équarissage '{0}' ne peut être supprimé car il comporte des documents ou il est rattaché à des communes !",
                    IdEtablissementEquarissage)
                Return False
            End If

            Return MyBase.Delete()
        End Function
#End Region

#Region " Propriétés "

#Region " ENTITE METIER "
        <SuppressMessage("Microsoft.Design", "CA1065")>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The business identity is the primary key string, so it is "N/A" before a key is
                ' set.
                Return IdEtablissementEquarissage
            End Get
        End Property

        <SuppressMessage("Microsoft.Design", "CA1065")>
        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Etablissement d'équarissage"
            End Get
        End Property
#End Region

        Public ReadOnly Property IdEtablissementEquarissage As String
            Get
                ' Returns "N/A" when no key is set; OnValidating's empty-key test does not catch
                ' this value.
                Return If(DatabasePrimaryKeyValue IsNot Nothing, DatabasePrimaryKeyValue.ToString, "N/A")
            End Get
        End Property

        Public Property NumeroCheptel() As IdentifiantCheptel
            Get
                Return _NumCheptel
            End Get
            Set
                ' Object.Equals returns True when both are Nothing and otherwise defers to
                ' IdentifiantCheptel's own Equals. The change events name Cheptel and
                ' LibelleNumeroCheptel too, because both are computed from this field.
                If Not Equals(_NumCheptel, Value) Then
                    OnPropertyChanging("NumeroCheptel", "Cheptel", "LibelleNumeroCheptel")
                    _NumCheptel = Value
                    OnPropertyChanged("NumeroCheptel", "Cheptel", "LibelleNumeroCheptel")
                End If
            End Set
        End Property

        Public ReadOnly Property LibelleNumeroCheptel As String
            Get
                ' Gives an empty string rather than Nothing, so bindings always get text.
                Return If(_NumCheptel Is Nothing, String.Empty, _NumCheptel.IdentifiantTiersFormatted)
            End Get
        End Property

        Public ReadOnly Property Cheptel As Cheptel
            Get
                ' Nothing caches the result: each read calls Cheptel.Load again with the current
                ' identifier.
                Return If(_NumCheptel Is Nothing, Nothing, Cheptel.Load(_NumCheptel))
            End Get
        End Property

        Public Property DateDebutActivite() As Date
            Get
                Return _DtDebutActivite
            End Get
            Set
                ' Dates are boxed and compared by value, so setting the same date again raises no
                ' events.
                If Not Equals(_DtDebutActivite, Value) Then
                    OnPropertyChanging("DateDebutActivite")
                    _DtDebutActivite = Value
                    OnPropertyChanged("DateDebutActivite")
                End If
            End Set
        End Property

        Public Property DateFinActivite() As Date
            Get
                Return _DtFinActivite
            End Get
            Set
                If Not Equals(_DtFinActivite, Value) Then
                    OnPropertyChanging("DateFinActivite")
                    _DtFinActivite = Value
                    OnPropertyChanged("DateFinActivite")
                End If
            End Set
        End Property

        Public Property NumeroServeurVocal() As String
            Get
                Return _NumServeurVocal
            End Get
            Set
                If Not Equals(_NumServeurVocal, Value) Then
                    OnPropertyChanging("NumeroServeurVocal")
                    _NumServeurVocal = Value
                    OnPropertyChanged("NumeroServeurVocal")
                End If
            End Set
        End Property

        Public Property NumeroAssistance() As String
            Get
                Return _NumAssistance
            End Get
            Set
                If Not Equals(_NumAssistance, Value) Then
                    OnPropertyChanging("NumeroAssistance")
                    _NumAssistance = Value
                    OnPropertyChanged("NumeroAssistance")
                End If
            End Set
        End Property

        Public Property SiteWeb() As String
            Get
                Return _SiteWeb
            End Get
            Set
                If Not Equals(_SiteWeb, Value) Then
                    ' LienHttpSiteWeb is announced as well because it is built from this field on
                    ' every read.
                    OnPropertyChanging("SiteWeb", "LienHttpSiteWeb")
                    _SiteWeb = Value
                    OnPropertyChanged("SiteWeb", "LienHttpSiteWeb")
                End If
            End Set
        End Property

        Public ReadOnly Property LienHttpSiteWeb() As Uri
            Get
                ' An empty value gives Nothing. Any other text must be an absolute URI, or the Uri
                ' constructor throws UriFormatException when the property is read.
                Return If(String.IsNullOrEmpty(_SiteWeb), Nothing, New Uri(_SiteWeb))
            End Get
        End Property

        Public Property NomResponsable() As String
            Get
                Return _NomResponsable
            End Get
            Set
                If Not Equals(_NomResponsable, Value) Then
                    OnPropertyChanging("NomResponsable")
                    _NomResponsable = Value
                    OnPropertyChanged("NomResponsable")
                End If
            End Set
        End Property

        Public Property TelephoneResponsable() As String
            Get
                Return _TelResponsable
            End Get
            Set
                If Not Equals(_TelResponsable, Value) Then
                    OnPropertyChanging("TelephoneResponsable")
                    _TelResponsable = Value
                    OnPropertyChanged("TelephoneResponsable")
                End If
            End Set
        End Property

        Public Property MailResponsable() As String
            Get
                Return _MailResponsable
            End Get
            Set
                If Not Equals(_MailResponsable, Value) Then
                    OnPropertyChanging("MailResponsable", "LienMailResponsable")
                    _MailResponsable = Value
                    OnPropertyChanged("MailResponsable", "LienMailResponsable")
                End If
            End Set
        End Property

        Public ReadOnly Property LienMailResponsable() As Uri
            Get
                ' The mailto: scheme is added here, so the stored address holds no scheme; an
                ' empty address gives Nothing.
                Return If(String.IsNullOrEmpty(_MailResponsable), Nothing, New Uri("mailto:" & _MailResponsable))
            End Get
        End Property

        Public Property Notes() As String
            Get
                Return _Notes
            End Get
            Set
                If Not Equals(_Notes, Value) Then
                    OnPropertyChanging("Notes")
                    _Notes = Value
                    OnPropertyChanged("Notes")
                End If
            End Set
        End Property

        Public Property NomEtablissement() As String
            Get
                Return _NomEtablissement
            End Get
            Set
                If Not Equals(_NomEtablissement, Value) Then
                    OnPropertyChanging("NomEtablissement")
                    _NomEtablissement = Value
                    OnPropertyChanged("NomEtablissement")
                End If
            End Set
        End Property

        Public ReadOnly Property Documents() As EquarissageDocumentCollection
            Get
                ' The first read loads the collection; later reads return the same instance until
                ' FillEntityFromDataRow clears the loaded flag.
                LoadDocuments()
                Return _Documents
            End Get
        End Property

        Public ReadOnly Property Communes() As EquarissageCommuneCollection
            Get
                LoadCommunes()
                Return _Communes
            End Get
        End Property

        Public ReadOnly Property EstUtilise As Boolean
            Get
                ' Runs a database query on every read, so callers should not read it in a loop.
                Return IsUsed(Me)
            End Get
        End Property

        Public ReadOnly Property EstAtemax() As Boolean
            Get
                ' Case-sensitive substring test on the identifier: the token may appear anywhere,
                ' and the "N/A" of an unkeyed instance never matches.
                Return IdEtablissementEquarissage.Contains("ATEMAX")
            End Get
        End Property

        Public ReadOnly Property EstSifdda() As Boolean
            Get
                Return IdEtablissementEquarissage.Contains("SIFDDA")
            End Get
        End Property

#End Region

#Region " Méthodes "
        Private Sub LoadDocuments()
            ' The flag is set only after Load returns, so if loading throws the flag stays False
            ' and the next access tries again.
            If Not _Loaded_Documents Then
                _Documents = EquarissageDocumentCollection.Load(Me)
                _Loaded_Documents = True
            End If
        End Sub

        Private Sub LoadCommunes()
            ' Same one-time loading as LoadDocuments, applied to the communes collection.
            If Not _Loaded_Communes Then
                _Communes = EquarissageCommuneCollection.Load(Me)
                _Loaded_Communes = True
            End If
        End Sub
#End Region

#Region " Fonctions partagées "
        ''' <summary>
        ''' Creates a new worker for each call and returns the single row the stored procedure
        ''' yields for the identifier.
        ''' </summary>
        Private Shared Function ReadData(idEtab As String) As DataRow
            Dim dbProxy As SqlServerWorker = NewEdeDataWorker.NewInstance()
            Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter() _
                                    {
                                        New SqlClient.SqlParameter("@IdEtabEquarissage", idEtab)
                                    }

            Return dbProxy.GetDataRow(
                    CommandType.StoredProcedure,
                    "ref.sp_get_EQUA_ETABLISSEMENT_Id",
                    params
                )
        End Function

        Public Shared Function IsUsed(etab As EquarissageEtablissement) As Boolean
            If (etab Is Nothing) Then Throw New ArgumentNullException("etab")

            ' The scalar is converted with CInt and compared with zero, so any positive count
            ' means documents or communes still refer to the establishment.
            Return CInt(
                NewEdeDataWorker.NewInstance().ExecuteScalar(
                    CommandType.StoredProcedure,
                    "ref.sp_getUsed_EQUA_ETABLISSEMENT",
                    New SqlClient.SqlParameter("@CdEtabEquarissage", etab.IdEtablissementEquarissage)
                )
            ) > 0
        End Function

        ''' <summary>
        ''' Shared so that OnValidating can pass Me while other callers can test any instance; it
        ''' reads the instance's current, possibly unsaved, dates rather than the stored ones.
        ''' </summary>
        Public Shared Function EstIncoherent(etab As EquarissageEtablissement) As Boolean
            If (etab Is Nothing) Then Throw New ArgumentNullException("etab")

            Dim paramEtab As New SqlClient.SqlParameter("@IdEtabEquarissage", SqlDbType.VarChar, 10)
            Dim paramDateDebut As New SqlClient.SqlParameter("@DtDebutActivite", SqlDbType.DateTime)
            ' The name differs from the @DtFinActivite used when saving; each name must match the
            ' parameter declared by its own procedure.
            Dim paramDateFin As New SqlClient.SqlParameter("@DtFin", SqlDbType.DateTime)
            Dim dbProxy As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()

            ' The Shared FillParameter of SqlServerWorker is used because a Shared method has no
            ' instance to call the inherited one on.
            paramEtab.Value = SqlServerWorker.FillParameter(etab.IdEtablissementEquarissage)
            paramDateDebut.Value = SqlServerWorker.FillParameter(etab.DateDebutActivite)
            paramDateFin.Value = SqlServerWorker.FillParameter(etab.DateFinActivite)

            Return CInt(
                dbProxy.ExecuteScalar(
                    CommandType.StoredProcedure,
                    "dbo.sp_getIncoherent_EQUA_ETABLISSEMENT",
                    paramEtab,
                    paramDateDebut,
                    paramDateFin
                )
            ) > 0
        End Function
#End Region

#Region " Statique "
        ''' <summary>
        ''' Indexes every establishment by identifier. Keys use the default ordinal string comparer,
        ''' so lookups are case-sensitive. A duplicate identifier in the loaded collection makes Add
        ''' throw ArgumentException.
        ''' </summary>
        <Serializable>
        Private NotInheritable Class EquarissageEtablissementDictionary
            Inherits Dictionary(Of String, EquarissageEtablissement)

            Private Sub New()
                MyBase.New
            End Sub

            Public Sub New(queryResult As IEnumerable(Of EquarissageEtablissement))
                MyBase.New

                ' Each entity is stored under IdEtablissementEquarissage, the same key that
                ' lookups use.
                For Each etab As EquarissageEtablissement In queryResult
                    Add(etab.IdEtablissementEquarissage, etab)
                Next
            End Sub

            ' Initialisation pour la désérialisation
            <SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
                MyBase.New(info, context)
            End Sub

            <System.Security.SecurityCritical()>
            Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
                MyBase.GetObjectData(info, context)
            End Sub

            ''' <summary>
            ''' Builds the whole cache in one pass from EquarissageEtablissementCollection.Load.
            ''' </summary>
            Public Shared Function Load() As EquarissageEtablissementDictionary
                Return New EquarissageEtablissementDictionary(
                              EquarissageEtablissementCollection.Load()
                           )
            End Function
        End Class

        ''' <summary>
        ''' Shared by all instances; it is Nothing before first use and again after each
        ''' ResetDictionary.
        ''' </summary>
        Private Shared _DicEtablissementEquarissage As EquarissageEtablissementDictionary

        Private Shared ReadOnly Property Dictionary As EquarissageEtablissementDictionary
            Get
                ' Loads on first access after startup or after a reset, so the cost of a full
                ' reload falls on the next lookup.
                If _DicEtablissementEquarissage Is Nothing Then
                    _DicEtablissementEquarissage = EquarissageEtablissementDictionary.Load
                End If

                Return _DicEtablissementEquarissage
            End Get
        End Property

        ''' <summary>
        ''' Retourne un étabissement d'équarissage.
        ''' </summary>
        ''' <param name="idEtabEquarissage"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetEtablissementEquarissage(idEtabEquarissage As String) As EquarissageEtablissement
            ' Returns Nothing for an unknown identifier instead of throwing. A Nothing identifier
            ' still makes ContainsKey throw ArgumentNullException.
            Return If(Not Dictionary.ContainsKey(idEtabEquarissage), Nothing, Dictionary.Item(idEtabEquarissage))
        End Function

        ''' <summary>
        ''' Teste si un étabissement d'équarissage existe dans la base de données.
        ''' </summary>
        ''' <param name="idEtabEquarissage"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function EtablissementEquarissageExists(idEtabEquarissage As String) As Boolean
            ' Answers from the cached dictionary, which may be reloaded first, not from a direct
            ' query per identifier.
            Return Dictionary.ContainsKey(idEtabEquarissage)
        End Function

        Private Shared Sub ResetDictionary()
            ' Dropping the reference is enough: the Dictionary property rebuilds the cache on its
            ' next read.
            _DicEtablissementEquarissage = Nothing
        End Sub
#End Region
    End Class
End Namespace
