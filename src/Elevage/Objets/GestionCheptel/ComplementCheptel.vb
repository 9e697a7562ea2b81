Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Lordaren.Objets.Core
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.GestionCheptel

    ''' <summary>
    ''' Herd complement with a validity period. The herd and type are required, the end date may be
    ''' open, and the organisme always follows the type's organisme.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ComplementCheptel
        Inherits NewEdeLordarenUpdatableDataEntity
        Implements ICopyable(Of ComplementCheptel)

#Region "Champs privés"

        Private _Cheptel As Cheptel
        Private _TypeComplement As TypeComplementCheptel
        Private _DtDebutValidite As Date
        Private _DtFinValidite As Date
        Private _Observations As String

#End Region

#Region "Constructeurs"

        ''' <summary>Constructeur par défaut.</summary>
        Public Sub New()
            ' Uses the same four authorization rules as the DataRow constructor, so keep both
            ' lists in step.
            MyBase.New(
                RegleAutorisationEntite.Autorise,
                RegleAutorisationEntite.AutoriseSansProprietaire,
                RegleAutorisationEntite.AutoriseSansProprietaire,
                RegleAutorisationEntite.AutoriseSansProprietaire)
        End Sub

        ''' <summary>Constructeur utilisé par les routines de chargement des données.</summary>
        ''' <param name="dRow">DataRow à partir de laquelle est créé l'objet.</param>
        ''' <param name="rowPosition">Position de la ligne.</param>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' Only the Load functions call this, always with rowPosition 1.
            MyBase.New(
                RegleAutorisationEntite.Autorise,
                RegleAutorisationEntite.AutoriseSansProprietaire,
                RegleAutorisationEntite.AutoriseSansProprietaire,
                RegleAutorisationEntite.AutoriseSansProprietaire,
                dRow,
                rowPosition)
        End Sub

#End Region

#Region "Gestion de la sérialisation"

        ''' <summary>Constructeur de désérialisation.</summary>
        ''' <param name="info">Informations sérialisées.</param>
        ''' <param name="context">Contexte de la désérialisation.</param>
        ''' <remarks>NOTE : Implémenté pour respecter les recommandations du FxCop.</remarks>
        Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

            ' Only the base class state is restored here. The fields of this class are not read
            ' back by this constructor.
            MyBase.New(info, context)

            ' RAPPEL : Ce constructeur de désérialisation a été ajouté pour que l'objet ComplementCheptel soit conforme aux
            '          recommandations de FxCop. L'implémentation de la désérialisation devra se trouver lorsque celle-ci sera 
            '          requise.

        End Sub

        ''' <summary>Point d'entrée pour la sérialisation.</summary>
        ''' <param name="info">Informations sérialisées.</param>
        ''' <param name="context">Contexte de la sérialisation.</param>
        ''' <remarks>NOTE : Implémenté pour respecter les recommandations du FxCop.</remarks>
        <Security.SecurityCritical> _
        Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

            MyBase.GetObjectData(info, context)

            ' RAPPEL : Ce point d'entrée de la sérialisation a été ajouté pour que l'objet ComplementCheptel soit conforme aux
            '          recommandations de FxCop. L'implémentation de la sérialisation devra se trouver ici lorsque celle-ci sera 
            '          requise.

        End Sub

        ''' <summary>Sérialisation des champs propres à l'objet dans le flux vers le fichier de données.</summary>
        ''' <param name="writer">Flux vers le fichier de sérialisation.</param>
        ''' <param name="context">Contexte d'exécution.</param>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

            ' Validation des paramètres.
            If writer Is Nothing = True Then Throw New ArgumentNullException("writer")

            ' Sérialisation des propriétés génériques.
            MyBase.InternalSerializeOwnedData(writer, context)

            ' Sérialisation des propriétés propres à l'objet.
            writer.WriteObject(_Cheptel)
            ' The write order is herd, type, start date, end date, observations.
            ' InternalDeserializeOwnedData reads in exactly this order, so change both together or
            ' the stream will be read into the wrong fields.
            writer.WriteObject(_TypeComplement)
            ' An open period is written as Date.MinValue, the value that stands for "no end date"
            ' throughout the class.
            writer.WriteOptimized(_DtDebutValidite)
            writer.WriteOptimized(_DtFinValidite)
            writer.WriteOptimized(_Observations)

        End Sub

        ''' <summary>Désérialisation des champs propres à l'objet dans le flux depuis le fichier de données.</summary>
        ''' <param name="reader">Flux depuis le fichier de sérialisation.</param>
        ''' <param name="context">Contexte d'exécution.</param>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

            ' Validation des paramètres.
            If reader Is Nothing = True Then Throw New ArgumentNullException("reader")

            ' Désérialisation des propriétés génériques.
            MyBase.InternalDeserializeOwnedData(reader, context)

            ' Désérialisation des propriétés propres à l'objet.
            With reader
                ' Must mirror the write order in InternalSerializeOwnedData field for field.
                _Cheptel = CType(.ReadObject(), Cheptel)
                _TypeComplement = CType(.ReadObject(), TypeComplementCheptel)
                _DtDebutValidite = .ReadOptimizedDateTime()
                _DtFinValidite = .ReadOptimizedDateTime()
                _Observations = .ReadOptimizedString()
            End With

        End Sub

#End Region

#Region "Interface IDataEntity"

#Region "Interface IDataEntityCopy"

        ''' <summary>
        ''' The copy comes from the base CopyCore and is cast back to this class.
        ''' </summary>
        Public Function Copy() As ComplementCheptel Implements ICopyable(Of ComplementCheptel).Copy

            Return CType(MyBase.CopyCore(), ComplementCheptel)

        End Function

#End Region

#Region "Interface IDataEntityFillingCritical"

        ''' <summary>
        ''' Re-reads the row by the current primary key. If the record no longer exists, the result
        ''' is whatever ReadData returns for a missing row.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow

            Get

                Return ComplementCheptel.ReadData(Me.IdComplement)

            End Get

        End Property

#End Region

#End Region

#Region "Interface IDataEntityInitializableDataRow"

        ''' <summary>
        ''' Expects the columns IdComplement, Cheptel, CdTypeComplement, CdOrganisme and
        ''' DtDebutValidite, plus the nullable DtFinValidite and Observations.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            If dRow Is Nothing = True Then Throw New ArgumentNullException("dRow")

            ' Récupération des champs génériques.
            Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdComplement")))
            ' The herd identifier is always built with the "FR" prefix. Each row triggers one
            ' Cheptel.Load and one TypeComplementCheptel.Load, so a collection of N rows makes 2N
            ' extra loads.
            _Cheptel = Cheptel.Load(New IdentifiantCheptel("FR", dRow("Cheptel").ToString))
            _TypeComplement = TypeComplementCheptel.Load(dRow("CdTypeComplement").ToString, dRow("CdOrganisme").ToString)
            _DtDebutValidite = CDate(dRow("DtDebutValidite"))
            ' A database NULL becomes Nothing, that is Date.MinValue, which EstActif and the
            ' validation treat as an open period.
            _DtFinValidite = If(dRow.IsNull("DtFinValidite") = False, CDate(dRow("DtFinValidite")), Nothing)
            ' A NULL becomes an empty string, and any other value is trimmed, so a loaded entity
            ' never holds Nothing here.
            _Observations = If(dRow.IsNull("Observations") = False, dRow("Observations").ToString.Trim, String.Empty)

            ' Must run after _TypeComplement is set. The organisme is derived from the type, with
            ' the same rule as in the TypeComplement setter.
            MyBase.Organisme = If(_TypeComplement Is Nothing OrElse _TypeComplement.Organisme Is Nothing, Nothing, _TypeComplement.Organisme)

        End Sub

#End Region

#Region "Interface IValidatableEntity"

        ''' <summary>
        ''' Checks run in order and stop at the first failure, so the user sees one warning at a
        ''' time. The overlap check queries the database and runs only after every local check has
        ''' passed.
        ''' </summary>
        Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

            ' Validation des paramètres.
            If e Is Nothing = True Then Throw New ArgumentNullException("e")

            MyBase.OnValidating(e)

            ' Cheptel : Obligatoire
            If _Cheptel Is Nothing = True Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le cheptel de ce complément est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Type de complément : Obligatoire
            If _TypeComplement Is Nothing = True Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de complément est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Date de début de validité : Obligatoire
            If _DtDebutValidite = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité de ce complément est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Date de fin de validité : Postérieure à la date de début de validité
            If _DtFinValidite <> Nothing AndAlso _DtFinValidite <= _DtDebutValidite Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin de validité de ce complément ne peut être inférieure ou égale à la date de début de validité !")
                e.Validated = False
                Exit Sub
            End If

            ' Test sur chevauchement / doublons
            If EstChevauchement(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce complément est incompatible avec les autres périodes de ce type de complément !")
                e.Validated = False
                Exit Sub
            End If

        End Sub

#End Region

#Region "Interface IBusinessEntityTextIdentifier"

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String

            Get

                ' The business identity is the primary key written as an invariant-culture number.
                Return Me.IdComplement.ToNumberInvariantString

            End Get

        End Property

#End Region

#Region "Interface IBusinessEntityTextType"

        Public Overrides ReadOnly Property TypeEntiteMetier As String

            Get

                Return "Complément d'information pour un cheptel"

            End Get

        End Property

#End Region

#Region "Propriétés génériques"

        ''' <summary>Identifiant du complément d'information.</summary>
        Public ReadOnly Property IdComplement As Integer
            Get
                ' The key is set from the IdComplement column when loaded from a row.
                Return CInt(Me.DatabasePrimaryKeyValue)
            End Get
        End Property


        ''' <summary>
        ''' Setting the number replaces the whole herd with what Cheptel.Load returns for it. Both
        ''' property names are raised because both views change.
        ''' </summary>
        Public Property NumeroCheptel As IdentifiantCheptel
            Get
                Return _Cheptel?.NumeroCheptel
            End Get
            Set(value As IdentifiantCheptel)
                ' An equal number does not reload the herd.
                If (Not Object.Equals(_Cheptel?.NumeroCheptel, value)) Then
                    Me.OnPropertyChanging("NumeroCheptel", "Cheptel")
                    _Cheptel = Cheptel.Load(value)
                    Me.OnPropertyChanged("NumeroCheptel", "Cheptel")
                End If
            End Set
        End Property
        ''' <summary>Cheptel pour lequel le complément est créé.</summary>
        Public Property Cheptel As Cheptel
            Get
                Return _Cheptel
            End Get
            Set(ByVal value As Cheptel)
                ' NumeroCheptel is derived from the herd, so its change is notified here as well.
                If (Not Object.Equals(_Cheptel, value)) Then
                    Me.OnPropertyChanging("NumeroCheptel", "Cheptel")
                    _Cheptel = value
                    Me.OnPropertyChanged("NumeroCheptel", "Cheptel")
                End If
            End Set
        End Property

        ''' <summary>Code de l'organisme associé à ce complément.</summary>
        Public ReadOnly Property CodeOrganisme As String
            Get
                ' Read-only here. The organisme changes only through the TypeComplement setter or
                ' on load.
                Return MyBase.CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Organisme As Organisme
            Get
                Return MyBase.Organisme
            End Get
        End Property

        ''' <summary>Libellé du type de complément.</summary>
        Public ReadOnly Property LibelleTypeComplement As String
            Get
                ' Returns an empty string instead of Nothing when no type is set.
                Return If(_TypeComplement IsNot Nothing, _TypeComplement.LibelleTypeComplement, String.Empty)
            End Get
        End Property

        ''' <summary>Code du type de complément.</summary>
        Public ReadOnly Property CodeTypeComplement As String
            Get
                ' Returns an empty string instead of Nothing when no type is set. EstChevauchement
                ' sends this value as the type code.
                Return If(_TypeComplement IsNot Nothing, _TypeComplement.IdTypeComplement, String.Empty)
            End Get
        End Property

        Public Property TypeComplement As TypeComplementCheptel
            Get
                Return _TypeComplement
            End Get
            Set(value As TypeComplementCheptel)
                If Not Object.Equals(_TypeComplement, value) Then
                    ' All three notified properties are derived from the type and change with it.
                    Me.OnPropertyChanging("CodeTypeComplement", "TypeComplement", "LibelleTypeComplement")
                    _TypeComplement = value

                    ' On maintient l'organisme à partir de celui du type de complément
                    MyBase.Organisme = If(_TypeComplement Is Nothing OrElse _TypeComplement.Organisme Is Nothing, Nothing, _TypeComplement.Organisme)
                    Me.OnPropertyChanged("CodeTypeComplement", "TypeComplement", "LibelleTypeComplement")
                End If
            End Set
        End Property

        ''' <summary>Date de début de la période de validité.</summary>
        Public Property DateDebutValidite As Date
            Get
                Return _DtDebutValidite
            End Get
            Set(ByVal value As Date)
                If (Not Object.Equals(_DtDebutValidite, value)) Then
                    Me.OnPropertyChanging("DateDebutValidite")
                    _DtDebutValidite = value
                    Me.OnPropertyChanged("DateDebutValidite")
                End If
            End Set
        End Property


        ''' <summary>Date de fin de la période de validité.</summary>
        Public Property DateFinValidite As Date
            Get
                Return _DtFinValidite
            End Get
            Set(ByVal value As Date)
                ' Setting Nothing (Date.MinValue) reopens the period.
                If (Not Object.Equals(_DtFinValidite, value)) Then
                    Me.OnPropertyChanging("DateFinValidite")
                    _DtFinValidite = value
                    Me.OnPropertyChanged("DateFinValidite")
                End If
            End Set
        End Property


        ''' <summary>Observations à propos du complément.</summary>
        Public Property Observations As String
            Get
                Return _Observations
            End Get
            Set(value As String)
                If (Not Object.Equals(_Observations, value)) Then
                    Me.OnPropertyChanging("Observations")
                    _Observations = value
                    Me.OnPropertyChanged("Observations")
                End If
            End Set
        End Property

        ''' <summary>Indique si le complément est "actif", c'est-à-dire que sa période de validité n'est pas close.</summary>
        ''' <value>True ou False suivant que la période est "active" ou pas.</value>
        Public ReadOnly Property EstActif As Boolean
            Get
                ' True only when there is no end date. The current date is not considered, so a
                ' future end date already counts as not active.
                Return (_DtFinValidite = Nothing)
            End Get
        End Property

#End Region

#Region "Méthodes d'accès aux données"

        ''' <summary>
        ''' Enregistre le complément selon le mode ("I", "U" ou "D"). Un ajout reçoit l'identifiant
        ''' créé ; une fin de validité ouverte (Date.MinValue) est enregistrée à NULL.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            Dim QryResult As QueryResult

            '//Création des paramètres.
            Dim paramMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
            paramMODE.Value = FillParameter(mode)
            Dim paramPK As New SqlParameter("@IdComplement", SqlDbType.Int)
            paramPK.Value = FillParameter(Me.IdComplement)
            Dim paramCheptel As New SqlParameter("@Cheptel", SqlDbType.Char, 8)
            paramCheptel.Value = FillParameter(Me.NumeroCheptel?.Numero)
            Dim paramOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
            paramOrga.Value = FillParameter(Me.CodeOrganisme)
            Dim paramTypeComplement As New SqlParameter("@CdTypeComplement", SqlDbType.VarChar, 10)
            paramTypeComplement.Value = FillParameter(Me.CodeTypeComplement)
            Dim paramDtDebutValidite As New SqlParameter("@DtDebutValidite", SqlDbType.DateTime)
            paramDtDebutValidite.Value = FillParameter(Me.DateDebutValidite)
            Dim paramDtFinValidite As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
            paramDtFinValidite.Value = FillParameter(Me.DateFinValidite)
            Dim paramObservations As New SqlParameter("@Observations", SqlDbType.VarChar, 255)
            paramObservations.Value = FillParameter(Me.Observations)

            '//Exécution de la requête.
            QryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_CHEP_COMPLEMENTS", paramMODE, paramPK, paramCheptel, paramOrga,
                                        paramTypeComplement, paramDtDebutValidite, paramDtFinValidite, paramObservations)
            Return ProcessEntityWithUpdateResults(QryResult)
        End Function

        Private Shared Function ReadData(ByVal idCompl As Integer) As DataRow

            ' Load treats a Nothing result as "no record for this key".
            Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEP_COMPLEMENTS_Id",
                                                New SqlParameter("@IdComplement", idCompl))

        End Function

        ''' <summary>Charge un complément depuis une PK.</summary>
        ''' <param name="idCompl">PK.</param>
        ''' <returns>Complément rechargé.</returns>
        Public Shared Function Load(ByVal idCompl As Integer) As ComplementCheptel

            Dim dRow As DataRow

            ' Lecture de la DataRow.
            dRow = ReadData(idCompl)
            ' Returns Nothing rather than throwing when no record matches.
            If dRow IsNot Nothing Then
                ' Retour de l'objet rechargé.
                Return New ComplementCheptel(dRow, 1)
            Else : Return Nothing
            End If

        End Function

        ''' <summary>Charge un complément depuis un cheptel, un type de complément et une date de recherche.</summary>
        ''' <param name="chept">Cheptel.</param>
        ''' <param name="typeCompl">Type de complément.</param>
        ''' <param name="dt">Date de recherche.</param>
        ''' <returns>Complément rechargé.</returns>
        ''' <exception cref="ArgumentNullException">Levée si le cheptel, le type de complément ou la date passés en paramètre sont nuls.</exception>
        Public Shared Function Load(ByVal chept As Cheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As Date) As ComplementCheptel

            ' Validation des paramètres.
            If chept Is Nothing Then Throw New ArgumentNullException("chept")
            If typeCompl Is Nothing Then Throw New ArgumentNullException("typeCompl")
            ' A Date cannot be null, so Date.MinValue is the value rejected here.
            If dt = Nothing Then Throw New ArgumentNullException("dt")

            ' If the herd has no number, the other overload throws ArgumentNullException for
            ' numeroCheptel.
            Return Load(chept.NumeroCheptel, typeCompl, dt)

        End Function

        ''' <summary>Charge un complément depuis un cheptel, un type de complément et une date de recherche.</summary>
        ''' <param name="numeroCheptel">Numéro du cheptel.</param>
        ''' <param name="typeCompl">Type de complément.</param>
        ''' <param name="dt">Date de recherche.</param>
        ''' <returns>Complément rechargé.</returns>
        ''' <exception cref="ArgumentNullException">Levée si le numéro de cheptel, le type de complément ou la date passés en paramètre sont nuls.</exception>
        Public Shared Function Load(ByVal numeroCheptel As IdentifiantCheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As Date) As ComplementCheptel

            Dim dRow As DataRow

            ' Validation des paramètres.
            If numeroCheptel Is Nothing Then Throw New ArgumentNullException("numeroCheptel")
            If typeCompl Is Nothing Then Throw New ArgumentNullException("typeCompl")
            If dt = Nothing Then Throw New ArgumentNullException("dt")

            ' Lecture de la DataRow.
            dRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEP_COMPLEMENTS_CheptelOrgaTypeDt",
                                                New SqlParameter("@Cheptel", numeroCheptel.Numero),
                                                New SqlParameter("@CdOrganisme", typeCompl.CodeOrganisme),
                                                New SqlParameter("@CdTypeComplement", typeCompl.IdTypeComplement),
                                                New SqlParameter("@DtRecherche", dt))

            If dRow IsNot Nothing Then
                ' Retour de l'objet rechargé.
                Return New ComplementCheptel(dRow, 1)
            Else : Return Nothing
            End If

        End Function

        ''' <summary>Renvoie le nombre d'occurences de la ressource demandée.</summary>
        ''' <param name="chept">Complément de recherche (cheptel).</param>
        ''' <param name="typeCompl">Complément de recherche (type de complément).</param>
        ''' <param name="dt">Complément de recherche (date de recherche).</param>
        ''' <returns>Compteur demandé.</returns>
        ''' <exception cref="ArgumentNullException">Levée si le cheptel passé en paramètre est nul.</exception>
        Public Shared Function GetCount(ByVal chept As Cheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As DateOnly) As Integer

            ' Validation des paramètres.
            If chept Is Nothing Then Throw New ArgumentNullException("chept")
            If typeCompl Is Nothing Then Throw New ArgumentNullException("typeCompl")
            ' Rejects DateOnly.MinValue, the default value of DateOnly.
            If dt = Nothing Then Throw New ArgumentNullException("dt")

            Return GetCount(chept.NumeroCheptel, typeCompl, dt)

        End Function

        Public Shared Function GetCount(ByVal numeroCheptel As IdentifiantCheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As DateOnly) As Integer

            Dim compteur As Object

            ' Validation des paramètres.
            If numeroCheptel Is Nothing Then Throw New ArgumentNullException("numeroCheptel")
            If typeCompl Is Nothing Then Throw New ArgumentNullException("typeCompl")
            If dt = Nothing Then Throw New ArgumentNullException("dt")

            ' Lecture de la DataRow.
            compteur = NewEdeDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "ede.sp_getCount_CHEP_COMPLEMENTS_CheptelOrgaTypeDt",
                                                New SqlParameter("@Cheptel", numeroCheptel.Numero),
                                                New SqlParameter("@CdOrganisme", typeCompl.CodeOrganisme),
                                                New SqlParameter("@CdTypeComplement", typeCompl.IdTypeComplement),
                                                New SqlParameter("@DtRecherche", dt))

            ' A Nothing result counts as zero. Any other result must be a boxed Integer for
            ' DirectCast to succeed.
            If compteur IsNot Nothing Then
                Return DirectCast(compteur, Integer)
            Else : Return 0
            End If

        End Function

        ''' <summary>
        ''' True when at least one record matches. Argument checks and exceptions are those of
        ''' GetCount.
        ''' </summary>
        Public Shared Function IsActif(ByVal chept As Cheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As DateOnly) As Boolean

            Return (GetCount(chept, typeCompl, dt) > 0)

        End Function

        Public Shared Function IsActif(ByVal numeroCheptel As IdentifiantCheptel, ByVal typeCompl As TypeComplementCheptel, ByVal dt As DateOnly) As Boolean

            Return (GetCount(numeroCheptel, typeCompl, dt) > 0)

        End Function

        ''' <summary>Retourne si un complément possède une période de validité (début et fin) qui recouvre une autre période de ce même complément.</summary>
        ''' <param name="compl">Complément de recherche.</param>
        ''' <returns>Vrai si la période de validité recouvre une autre période existante du même complément, False sinon.</returns>
        ''' <remarks>La vérification est faite pour chaque couple cheptel/organisme/type de complément.</remarks>
        Public Shared Function EstChevauchement(compl As ComplementCheptel) As Boolean

            Dim paramPK As SqlParameter
            Dim paramCheptel As SqlParameter
            Dim paramOrga As SqlParameter
            Dim paramTypeComplement As SqlParameter
            Dim paramDtDebutValidite As SqlParameter
            Dim paramDtFinValidite As SqlParameter
            Dim dWork As NewLordarenDataWorker

            ' Validation des paramètres.
            If compl Is Nothing Then Throw New ArgumentNullException("compl")

            ' Types and sizes must match the declaration of
            ' ede.sp_getchevauchement_CHEP_COMPLEMENTS: an 8-character herd number, a 5-character
            ' organisme and a type code of up to 10 characters.
            paramPK = New SqlParameter("@IdComplement", SqlDbType.Int)
            paramCheptel = New SqlParameter("@Cheptel", SqlDbType.Char, 8)
            paramOrga = New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
            paramTypeComplement = New SqlParameter("@CdTypeComplement", SqlDbType.VarChar, 10)
            paramDtDebutValidite = New SqlParameter("@DtDebutValidite", SqlDbType.DateTime)
            paramDtFinValidite = New SqlParameter("@DtFinValidite", SqlDbType.DateTime)

            dWork = NewEdeDataWorker.NewInstance

            ' The entity's own key is sent along with its period.
            paramPK.Value = SqlServerWorker.FillParameter(compl.IdComplement)
            ' Throws NullReferenceException when there is no herd. OnValidating rules that out
            ' before calling.
            paramCheptel.Value = SqlServerWorker.FillParameter(compl.NumeroCheptel.Numero)
            paramOrga.Value = SqlServerWorker.FillParameter(compl.CodeOrganisme)
            paramTypeComplement.Value = SqlServerWorker.FillParameter(compl.CodeTypeComplement)
            paramDtDebutValidite.Value = SqlServerWorker.FillParameter(compl.DateDebutValidite)
            ' An open period is sent as Date.MinValue through FillParameter.
            paramDtFinValidite.Value = SqlServerWorker.FillParameter(compl.DateFinValidite)

            ' Any positive count means the period overlaps another one for the same herd,
            ' organisme and type.
            Return (CInt(dWork.ExecuteScalar(CommandType.StoredProcedure, "ede.sp_getchevauchement_CHEP_COMPLEMENTS",
                                                             paramPK,
                                                             paramCheptel,
                                                             paramOrga,
                                                             paramTypeComplement,
                                                             paramDtDebutValidite,
                                                             paramDtFinValidite))) > 0

        End Function


#End Region

    End Class

End Namespace
