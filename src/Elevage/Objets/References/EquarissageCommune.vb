' Represents one dated link between a commune, keyed by its INSEE code, and an establishment code,
' valid from DtDebut to DtFin; a DtFin of Nothing leaves the period open. Rows come in through
' stored procedures into FillEntityFromDataRow and go out through InternalSaveEntityToDatabase.
' Own fields are serialized after the base data in a fixed order. OnValidating runs local checks
' first and queries the database for overlaps and establishment coherence only when those pass.
' EquarissageCommuneCollection loads links for all communes, one commune, one establishment, or
' one establishment at a date.
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.UI.Core
Imports GallaTor.Extensions
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace Elevage.Objets.References

    ''' <summary>
    ''' Sealed entity whose key, change tracking and save flow come from NewEdeUpdatableDataEntity;
    ''' ICopyable adds a typed Copy.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class EquarissageCommune
        Inherits NewEdeUpdatableDataEntity
        Implements ICopyable(Of EquarissageCommune)

#Region " MEMBRES "

        ''' <summary>
        ''' INSEE code of the commune, sent as Char(5) on save. The IdentifiantCheptel Load takes it
        ''' from the first five characters of Numero.
        ''' </summary>
        Private _CodeInsee As String
        ''' <summary>
        ''' Establishment code, sent as VarChar(10) on save; EtablissementEquarissage and
        ''' NomEtablissementEquarissage are recomputed from it on every read.
        ''' </summary>
        Private _CdEtabEquarissage As String
        ''' <summary>
        ''' Start of validity; Nothing, which is Date.MinValue for a Date, counts as unset and fails
        ''' validation.
        ''' </summary>
        Private _DtDebut As Date
        ''' <summary>
        ''' End of validity. Nothing (Date.MinValue) stands for an open end: a NULL DtFin column
        ''' loads as this value, and the date-order check skips it.
        ''' </summary>
        Private _DtFin As Date

#End Region

#Region " CONSTRUCTEUR "

        ' ===================================================================================================
        ' CONSTRUCTEUR
        ' ===================================================================================================
        Public Sub New()
            ' Public, unlike the collection constructors, so a new link can be created directly
            ' and filled through the properties.
            MyBase.New()
        End Sub

        ' ===================================================================================================
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' Used by InternalLoad with the single row it reads, passing position 1.
            MyBase.New(dRow, rowPosition)
        End Sub

        ' ===================================================================================================
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Deserialization constructor; own fields are restored by InternalDeserializeOwnedData
            ' after the base data.
            MyBase.New(info, context)
        End Sub

#End Region

        <Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Passes straight to the base; the own fields travel through the SerializationWriter
            ' methods below.
            MyBase.GetObjectData(info, context)
        End Sub

#Region " SERIALISATION "

        ' ===================================================================================================
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, "writer")

            ' Base data is written first and read first in InternalDeserializeOwnedData. The four
            ' fields then follow in a fixed order. Adding a field means inserting its write and
            ' its matching read at the same position, or every later field would be read from the
            ' wrong place.
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteOptimized(_CodeInsee)
                .WriteOptimized(_CdEtabEquarissage)
                .WriteOptimized(_DtDebut)
                .WriteOptimized(_DtFin)
            End With

        End Sub

        ' ===================================================================================================
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, "reader")

            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                ' Both strings are read before both dates, mirroring the writer; swapping any two
                ' reads misaligns every value after them.
                _CodeInsee = .ReadOptimizedString
                _CdEtabEquarissage = .ReadOptimizedString
                _DtDebut = .ReadOptimizedDateTime
                _DtFin = .ReadOptimizedDateTime
            End With

        End Sub

#End Region

#Region " COPIE "

        ' ===================================================================================================
        ' OBJET:		Implémente la copie de l'objet pour l'interface ICopyable
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Shadows Function Copy() As EquarissageCommune Implements ICopyable(Of EquarissageCommune).Copy
            ' Shadows the base Copy to return the concrete type. CopyCore does the work and its
            ' result is cast back, so it must produce an EquarissageCommune or DirectCast throws
            ' InvalidCastException.
            Return DirectCast(Me.CopyCore(), EquarissageCommune)
        End Function

#End Region

#Region " CORE "

        ' ===================================================================================================
        ' OBJET:		Propriété de rechargement du DataRow de l'objet au format de la base de données
        ' MODIFS:		Date - Nom - Description		
        ' ===================================================================================================
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                ' Reload goes through IdCommune, the row's own key (see FillEntityFromDataRow).
                Return ReadData(Me.IdCommune)
            End Get
        End Property

        ' ===================================================================================================
        ' OBJET:		Remplissage de l'objet à partir des données d'un datarow
        ' MODIFS:		Date - Nom - Description
        ' ===================================================================================================
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' The primary key is the IdCommune column: one commune can have several dated rows.
            ArgumentNullException.ThrowIfNull(dRow, "dRow")

            ' Gestion de la clef primaire
            SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdCommune")))
            ' DBNull.ToString yields an empty string, so a NULL code loads as empty and is then
            ' rejected by validation rather than throwing here.
            _CodeInsee = dRow("CodeInsee").ToString
            _CdEtabEquarissage = dRow("CdEtabEquarissage").ToString
            ' CDate on a DBNull value throws, so every row must carry a DtDebut.
            _DtDebut = CDate(dRow("DtDebut"))
            ' A NULL DtFin becomes Nothing, which for a Date is Date.MinValue; the rest of the
            ' class reads that value as an open end.
            _DtFin = If(Not dRow.IsNull("DtFin"), CDate(dRow("DtFin")), Nothing)

        End Sub

        ''' <summary>
        ''' Saves through ref.Action_EQUA_COMMUNE with the mode; an open end date is sent as NULL.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            ' The mode is sent as a single character, and IdCommune comes from the primary key set
            ' at load time. Every other value passes through FillParameter before binding.
            ' ProcessEntityWithUpdateResults turns the ExecuteNonQuery result into the Boolean
            ' handed back to the base save flow.
            Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "ref.Action_EQUA_COMMUNE",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdCommune", SqlDbType.Int) With {.Value = IdCommune},
                New SqlParameter("@CodeInsee", SqlDbType.Char, 5) With {.Value = FillParameter(_CodeInsee)},
                New SqlParameter("@CdEtabEquarissage", SqlDbType.VarChar, 10) With {.Value = FillParameter(_CdEtabEquarissage)},
                New SqlParameter("@DtDebut", SqlDbType.DateTime) With {.Value = FillParameter(_DtDebut)},
                New SqlParameter("@DtFin", SqlDbType.DateTime) With {.Value = FillParameter(_DtFin)}))
        End Function

#End Region

#Region " VALIDATION "

        ' ===================================================================================================
        ' ===================================================================================================
        Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, "e")

            ' Base validation runs first; the checks below only ever set Validated to False, never
            ' back to True, so a failure from the base is kept.
            MyBase.OnValidating(e)

            ' The checks run in order and stop at the first failure, so the user sees one warning
            ' at a time. The two database queries at the end run only once all local fields are
            ' present and correctly ordered.
            If (String.IsNullOrEmpty(_CodeInsee)) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                "Le code INSEE de la commune est obligatoire !")
                e.Validated = False
            ElseIf String.IsNullOrEmpty(_CdEtabEquarissage) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                "Le code d'Ã©tablissement d'Ã©quarissage est obligatoire !")
                e.Validated = False
            ElseIf _DtDebut = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                "La date de dÃ©but est obligatoire !")
                e.Validated = False
            ElseIf _DtFin <> Nothing AndAlso _DtFin < _DtDebut Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin ne peut Ãªtre infÃ©rieur Ã  la date de dÃ©but")
                e.Validated = False

            ElseIf EstChevauchement(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                "La pÃ©riode de validitÃ© de ce compte est incompatible avec les autres pÃ©riodes de cette commune !")
                e.Validated = False
            ElseIf EstIncoherent(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                    "La pÃ©riode de validitÃ© de cette commune est incompatible avec l'Ã©tablissement d'Ã©quarissage auquel elle est rattachÃ©e !")
                e.Validated = False
            End If

        End Sub

#End Region

#Region " PROPRIETES PUBLIQUES "

        ' ===================================================================================================
        ' PROPRIETE:		Récupération de l'identité de l'objet
        ' MODIFS:		Date - Nom - Description
        ' ===================================================================================================
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                ' The identity text is the numeric commune key, so two objects loaded from the
                ' same row report the same identity.
                Return Int32Extensions.ToNumberInvariantString(Me.IdCommune)
            End Get
        End Property

        ' ===================================================================================================
        ' PROPRIETE:		Récupération du type de l'objet
        ' MODIFS:		Date - Nom - Description			
        ' ===================================================================================================
        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Lien Commune/Equarissage"
            End Get
        End Property

        ' ===================================================================================================
        ' PROPRIETE:		Identifiant de l'objet
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public ReadOnly Property IdCommune() As Integer
            Get
                ' Reads back the key stored by SetObjectDatabasePrimaryKeyValue in
                ' FillEntityFromDataRow; CInt converts whatever object the base holds.
                Return CInt(DatabasePrimaryKeyValue)
            End Get
        End Property

        ' ===================================================================================================
        ' PROPRIETE:		Code INSEE de la commune de l'objet
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public Property CodeInsee() As String
            Get
                Return _CodeInsee
            End Get
            Set(ByVal value As String)
                ' Notifications fire only on a real change; Object.Equals also copes with Nothing
                ' on either side without throwing.
                If (Not Object.Equals(_CodeInsee, value)) Then
                    OnPropertyChanging("CodeInsee")
                    _CodeInsee = value
                    OnPropertyChanged("CodeInsee")
                End If
            End Set
        End Property

        ' ===================================================================================================
        ' OBJET:		Code établissement d'équarrissage
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public Property CodeEtablissementEquarissage() As String
            Get
                Return _CdEtabEquarissage
            End Get
            Set(ByVal value As String)
                If (Not Object.Equals(_CdEtabEquarissage, value)) Then
                    ' Announces the two derived properties along with the code, since both are
                    ' recomputed from _CdEtabEquarissage; listeners of the establishment or its
                    ' name see the change too.
                    OnPropertyChanging("CodeEtablissementEquarissage", "EtablissementEquarissage", "NomEtablissementEquarissage")
                    _CdEtabEquarissage = value
                    OnPropertyChanged("CodeEtablissementEquarissage", "EtablissementEquarissage", "NomEtablissementEquarissage")
                End If
            End Set
        End Property

        ' ===================================================================================================
        ' OBJET:		Etablissement d'équarrissage
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public ReadOnly Property EtablissementEquarissage() As EquarissageEtablissement
            Get
                ' Checks existence before fetching, so an unknown or empty code returns Nothing
                ' instead of reaching GetEtablissementEquarissage.
                If (Not EquarissageEtablissement.EtablissementEquarissageExists(_CdEtabEquarissage)) Then Return Nothing

                Return EquarissageEtablissement.GetEtablissementEquarissage(_CdEtabEquarissage)
            End Get
        End Property

        ' ===================================================================================================
        ' OBJET:		Nom d'établissement d'équarrissage
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public ReadOnly Property NomEtablissementEquarissage() As String
            Get
                ' A missing establishment shows as the marker text instead of throwing. The name
                ' is then read through the property a second time, which repeats the lookup.
                If (EtablissementEquarissage Is Nothing) Then Return "## ERROR ##"
                Return Me.EtablissementEquarissage.NomEtablissement
            End Get
        End Property

        ' ===================================================================================================
        ' PROPRIETE:		Date de début de l'objet
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public Property DateDebut() As Date
            Get
                Return _DtDebut
            End Get
            Set(ByVal value As Date)
                ' Object.Equals on boxed dates compares their values, so assigning the same date
                ' raises no notification.
                If (Not Object.Equals(_DtDebut, value)) Then
                    OnPropertyChanging("DateDebut")
                    _DtDebut = value
                    OnPropertyChanged("DateDebut")
                End If
            End Set
        End Property

        ' ===================================================================================================
        ' PROPRIETE:		Date de fin de l'objet
        ' MODIFS:		Date - Nom - Description																
        ' ===================================================================================================
        Public Property DateFin() As Date
            Get
                Return _DtFin
            End Get
            Set(ByVal value As Date)
                ' Assigning Nothing here reopens the period, since Date.MinValue is the open-end
                ' value that validation skips.
                If (Not Object.Equals(_DtFin, value)) Then
                    OnPropertyChanging("DateFin")
                    _DtFin = value
                    OnPropertyChanged("DateFin")
                End If
            End Set
        End Property

#End Region

#Region " METHODES PRIVEES "

        ' ===================================================================================================
        ' OBJET:		Lecture des données d'une commune pour des coordonnées données
        ' MODIF: 		Date - Nom - Description
        ' ===================================================================================================
        Private Shared Function ReadData(ByVal id As Integer) As DataRow
            ' Lecture de la ligne sans création de table temporaire
            Return NewEdeDataWorker.NewInstance.GetDataRow(Global.System.Data.CommandType.StoredProcedure, "ref.sp_get_EQUA_COMMUNE_Id", New SqlParameter("@IdCommune", id))

        End Function

#End Region

#Region " METHODES PUBLIQUES "

        ' ===================================================================================================
        ' OBJET:		Vérification de de l'existence d'une fiche incohérente
        ' MODIFS:		Date - Nom - Description	
        ' ===================================================================================================
        Public Shared Function EstChevauchement(ByVal com As EquarissageCommune) As Boolean
            ArgumentNullException.ThrowIfNull(com, "com")

            ' The typed parameters fix the SQL types: an Int key, DateTime bounds and a
            ' five-character code. The entity's own IdCommune is sent along with its dates and
            ' INSEE code.
            Dim prmIdCommune As New SqlParameter("@IdCommune", SqlDbType.Int)
            Dim dtDebut As New SqlParameter("@DtDebut", SqlDbType.DateTime)
            Dim dtFin As New SqlParameter("@DtFin", SqlDbType.DateTime)
            Dim cdINSEE As New SqlParameter("@CodeInsee", SqlDbType.Char, 5)


            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance

            prmIdCommune.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(com.IdCommune)
            dtDebut.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(com.DateDebut)
            dtFin.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(com.DateFin)
            cdINSEE.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(com.CodeInsee)

            ' The procedure's scalar, converted with CInt, decides the result: a count of 2 gives
            ' True, and 0 gives False.
            Return CInt(dWork.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_EQUA_COMMUNE", prmIdCommune, dtDebut, dtFin, cdINSEE)) > 0

        End Function

        ' ===================================================================================================
        ' OBJET:		Vérification de de l'existence d'une fiche incohérente
        ' MODIFS:		Date - Nom - Description	
        ' ===================================================================================================
        Public Shared Function EstIncoherent(ByVal com As EquarissageCommune) As Boolean
            ArgumentNullException.ThrowIfNull(com, "com")

            ' Only the establishment code and the two dates are sent; the commune is not, so the
            ' answer depends only on the period and the establishment.
            Dim cdEtabEquarissage As New SqlParameter("@CdEtabEquarissage", SqlDbType.VarChar, 10)
            Dim dtDebut As New SqlParameter("@DtDebut", SqlDbType.DateTime)
            Dim dtFin As New SqlParameter("@DtFin", SqlDbType.DateTime)

            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance

            cdEtabEquarissage.Value = SqlServerWorker.FillParameter(com.CodeEtablissementEquarissage)
            dtDebut.Value = SqlServerWorker.FillParameter(com.DateDebut)
            dtFin.Value = SqlServerWorker.FillParameter(com.DateFin)

            ' Same count convention as EstChevauchement: any value above zero means the period
            ' does not fit the establishment.
            Return CInt(dWork.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_EQUA_COMMUNE", cdEtabEquarissage, dtDebut, dtFin)) > 0

        End Function

#End Region

#Region " LOAD METHODS "

        ' ===================================================================================================
        ' OBJET:		Fonction gérant le chargement d'un objet à partir de son identifiant et de la date de recherche
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal cdInsee As String, ByVal dtRech As Date) As EquarissageCommune
            ' Looks up the link for one INSEE code and one search date; the result is Nothing when
            ' the procedure returns no row.
            Return InternalLoad(cdInsee, dtRech)
        End Function

        ' ===================================================================================================
        ' OBJET:		Fonction gérant le chargement d'une commune pour un numéro de cheptel donné
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal numChept As IdentifiantCheptel, ByVal dtRech As Date) As EquarissageCommune
            ArgumentNullException.ThrowIfNull(numChept, "numChept")

            ' Takes the first five characters of Numero as the INSEE code; a Numero shorter than
            ' five characters makes Substring throw ArgumentOutOfRangeException.
            Return InternalLoad(numChept.Numero.Substring(0, 5), dtRech)
        End Function

#Region " CORE "

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal cdInsee As String, ByVal dtRech As Date) As EquarissageCommune
            ' Lecture de la ligne sans création de table temporaire
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(Global.System.Data.CommandType.StoredProcedure, "ref.sp_get_EQUA_COMMUNE_CommuneDt", _
                                                                            New SqlParameter("@CodeInsee", cdInsee), _
                                                                            New SqlParameter("@DtRech", dtRech))
            ' Retour
            If (dRow IsNot Nothing) Then Return New EquarissageCommune(dRow, 1)
            ' Nothing signals that no link matched; a found row was wrapped above with position 1,
            ' the only row requested.
            Return Nothing

        End Function

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Collection of links with private construction. Every Load overload below funnels into an
    ''' InternalLoad that follows the same connect, fetch, fill, disconnect sequence.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EquarissageCommuneCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of EquarissageCommune)


#Region " CONSTRUCTEUR "

        ' ===================================================================================================
        ' CONSTRUCTEUR
        ' ===================================================================================================
        Private Sub New()
            ' Private so collections come only from NewInstance or a Load overload.
            MyBase.New()
        End Sub

#Region " Constructeur existant "

        ' ===================================================================================================
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Deserialization constructor; all state is restored by the base class.
            MyBase.New(info, context)
        End Sub

        ' ===================================================================================================
        Public Shared Function NewInstance() As EquarissageCommuneCollection
            Return New EquarissageCommuneCollection()
        End Function

        ' ===================================================================================================
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EquarissageCommune)) As EquarissageCommuneCollection
            Dim col As EquarissageCommuneCollection = NewInstance()
            ' Wraps an already computed sequence of links, such as a LINQ filter over another
            ' collection, into this type.
            col.InitializeCollection(queryResult)
            Return col
        End Function

#End Region

#End Region

        <Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Passes straight to the base, matching the serialization constructor, which also
            ' reads only through the base.
            MyBase.GetObjectData(info, context)
        End Sub

#Region " LOAD METHODS "

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une collection de toutes les communes éventuellement équarries
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Overloads Shared Function Load() As EquarissageCommuneCollection
            ' Loads every stored link with no handler attached.
            Return InternalLoad(handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            Return InternalLoad(handler)
        End Function

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une ensemble de communes éventuellement équarries pour une commune donnée
        ' MODIFS:		Date - Nom - Description		
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal cdInsee As String) As EquarissageCommuneCollection
            ' Loads all dated links for one INSEE code, with no handler.
            Return InternalLoad(cdInsee, handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal cdInsee As String, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            Return InternalLoad(cdInsee, handler)
        End Function

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une collection de éléments pour un établissement donné
        ' MODIFS:		Date - Nom - Description		
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal etab As EquarissageEtablissement) As EquarissageCommuneCollection
            ' Loads the links attached to one establishment, with no handler.
            Return InternalLoad(etab, handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            Return InternalLoad(etab, handler)
        End Function

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une collection de éléments pour un établissement donné à une date donnée
        ' MODIFS:		Date - Nom - Description		
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal dtRech As Date) As EquarissageCommuneCollection
            ' Loads the links of one establishment for a search date, with no handler.
            Return InternalLoad(etab, dtRech, handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal dtRech As Date, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            Return InternalLoad(etab, dtRech, handler)
        End Function

#Region " CORE METHODS "

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As EquarissageCommuneCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_EQUA_COMMUNE_All")
            ' A Nothing table gives a Nothing result, not an empty collection; the disconnect
            ' below then receives Nothing as the collection.
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal cdInsee As String, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            ' A Nothing code is refused here before any query; an empty string still passes
            ' through to the procedure.
            ArgumentNullException.ThrowIfNull(cdInsee, "cdInsee")

            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As EquarissageCommuneCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_EQUA_COMMUNE_CommuneAll", New SqlParameter("@CodeInsee", cdInsee))
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal etab As EquarissageEtablissement, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            ' The establishment's IdEtablissementEquarissage is sent as @CdEtabEquarissage, the
            ' code the links themselves store.
            ArgumentNullException.ThrowIfNull(etab, "etab")

            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As EquarissageCommuneCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_EQUA_COMMUNE_EtabAll", _
                                                    New SqlParameter("@CdEtabEquarissage", etab.IdEtablissementEquarissage))
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal etab As EquarissageEtablissement, ByVal dtRech As Date, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EquarissageCommuneCollection
            ArgumentNullException.ThrowIfNull(etab, "etab")
            ' Date is a value type, so Nothing here means Date.MinValue; that unset date is
            ' refused with ArgumentNullException before any query runs.
            If (dtRech = Nothing) Then Throw New ArgumentNullException("dtRech")

            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As EquarissageCommuneCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_EQUA_COMMUNE_EtabDt", _
                                                    New SqlParameter("@CdEtabEquarissage", etab.IdEtablissementEquarissage), _
                                                    New SqlParameter("@DtRech", dtRech))
            ' Same Nothing convention as the other loaders: no table means a Nothing collection.
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

#End Region

#End Region

    End Class

End Namespace
