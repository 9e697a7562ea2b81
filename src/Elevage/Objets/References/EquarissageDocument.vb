Imports System.Runtime.Serialization
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Newtonsoft.Json
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Data
Imports Lordaren.Elevage.FileSystem

Namespace Elevage.Objets.References

    ''' <summary>
    ''' Classe Document des établissement(s) ou personnes(s) rattaché(e)(s) à une convention d'équarrissage.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class EquarissageDocument
        Inherits NewEdeUpdatableDataEntity
        Implements ICopyable(Of EquarissageDocument)

#Region " VARIABLES MEMBRES "

        Private _CdEtabEquarissage As String    ' identifiant de l'établissement d'équarrissage 
        Private _NomDocument As String          ' nom (au sens fichier) du document
        Private _CheminDocument As String       ' chemin complet du document
        Private _DtDebValidite As Date          ' date de début de validité du document
        Private _DtFinValidite As Date          ' date de fin de validité du document
        Private _Notes As String                ' notes utilisateur éventuelles

#End Region

#Region " CONSTRUCTEURS "

        Public Sub New(etab As EquarissageEtablissement)
            MyBase.New()

            ' A document cannot be built from code without an establishment; a null argument
            ' throws.
            If (etab Is Nothing) Then
                Throw New ArgumentException("L'établissement d'équarissage ne peut être null.")
            Else
                ' Only the establishment's identifier is kept, not the object itself.
                _CdEtabEquarissage = etab.IdEtablissementEquarissage

            End If

        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " SERIALIZATION "

        ''' <summary>
        ''' Adds nothing to SerializationInfo beyond the base data.
        ''' </summary>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)

        End Sub

        ''' <summary>
        ''' <b>InternalSerializeOwnedData</b> : Assure les actions de sérialisation propres à l'objet "Equarissage Document"
        ''' (code généré automatiquement par FastSerializer v5.0)
        ''' </summary>
        ''' <param name="writer">Writer de sérialisation</param>
        ''' <param name="context">Contexte de sérialisation (optionnel)</param>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            If (writer Is Nothing) Then Throw New ArgumentNullException("writer")

            Call MyBase.InternalSerializeOwnedData(writer, context)

            ' This write order is the stream format mirrored by InternalDeserializeOwnedData; both
            ' dates are written even when the end date is Date.MinValue.
            writer.WriteOptimized(_CdEtabEquarissage)
            writer.WriteOptimized(_NomDocument)
            writer.WriteOptimized(_CheminDocument)
            writer.WriteOptimized(_DtDebValidite)
            writer.WriteOptimized(_DtFinValidite)
            writer.WriteOptimized(_Notes)

        End Sub

        ''' <summary>
        ''' <b>InternalDeserializeOwnedData</b> : Assure les actions de dé-sérialisation propres à l'objet "Equarissage Document"
        ''' (code généré automatiquement par FastSerializer v5.0)
        ''' </summary>
        ''' <param name="reader">Reader de dé-sérialisation</param>
        ''' <param name="context">Contexte de sérialisation (optionnel)</param>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            If (reader Is Nothing) Then Throw New ArgumentNullException("reader")

            ' Base data is read before this class's fields, matching the write side.
            Call MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                ' Fields are read in exactly the order InternalSerializeOwnedData writes them;
                ' adding, removing or reordering a field in one method and not the other shifts
                ' every later value.
                _CdEtabEquarissage = .ReadOptimizedString()
                _NomDocument = .ReadOptimizedString()
                _CheminDocument = .ReadOptimizedString()
                _DtDebValidite = .ReadOptimizedDateTime()
                _DtFinValidite = .ReadOptimizedDateTime()
                _Notes = .ReadOptimizedString()

            End With
        End Sub

#End Region

#Region " ICOPYABLE "

        ''' <summary>
        ''' Shadows hides the base Copy so callers get an EquarissageDocument without casting; the
        ''' copy itself comes from CopyCore.
        ''' </summary>
        Public Shadows Function Copy() As EquarissageDocument Implements ICopyable(Of EquarissageDocument).Copy
            Return CType(MyBase.CopyCore(), EquarissageDocument)
        End Function

#End Region

#Region " OVERRIDES "

#Region " ReloadDataRow "

        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                ' Reloading fetches the row again by the database key.
                Return ReadData(IdDocument)
            End Get
        End Property

#End Region

#Region " FillEntityFromDataRow "

        ''' <summary>
        ''' Rempli l'entité à partir de la ligne de données passée en paramètre.
        ''' </summary>
        ''' <param name="dRow">Ligne de données source à partir de laquelle remplir l'entité (ne peut être nulle ou vide).</param>
        ''' <param name="rowPosition">Position de la ligne dans la table d'origine.</param>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")

            ' The key column has no null guard; CInt on DBNull throws.
            SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdDocument")))

            ' DBNull.ToString returns an empty string, so a null code, name or path loads as ""
            ' and is then refused by OnValidating.
            _CdEtabEquarissage = dRow("CdEtabEquarissage").ToString
            _NomDocument = dRow("NomDocument").ToString
            _CheminDocument = dRow("CheminDocument").ToString
            ' The start date has no null guard; a null in this column makes CDate throw.
            _DtDebValidite = CDate(dRow("DtDebValidite"))
            ' A null end date is stored as Date.MinValue, which the rest of the class reads as "no
            ' end date": validation skips the end-before-start check and the coherence query
            ' receives MinValue as the end.
            _DtFinValidite = If(dRow.IsNull("DtFinValidite"), [Date].MinValue, CDate(dRow("DtFinValidite")))
            ' A null note loads as an empty string, whereas a new instance keeps Notes as Nothing
            ' until it is set.
            _Notes = If(dRow.IsNull("Notes"), String.Empty, dRow("Notes").ToString)

        End Sub

#End Region

#Region " InternalSaveEntityToDatabase "

        ''' <summary>
        ''' Enregistre le document par ref.Action_EQUA_DOCUMENT selon le mode ; une fin de validité
        ''' non renseignée est envoyée à NULL.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "ref.Action_EQUA_DOCUMENT",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdDocument", SqlDbType.Int) With {.Value = IdDocument},
                New SqlParameter("@CdEtabEquarissage", SqlDbType.VarChar, 10) With {.Value = FillParameter(_CdEtabEquarissage)},
                New SqlParameter("@NomDocument", SqlDbType.VarChar, 255) With {.Value = FillParameter(_NomDocument)},
                New SqlParameter("@CheminDocument", SqlDbType.VarChar, 1000) With {.Value = FillParameter(_CheminDocument)},
                New SqlParameter("@DtDebutValidite", SqlDbType.DateTime) With {.Value = FillParameter(_DtDebValidite)},
                New SqlParameter("@DtFinValidite", SqlDbType.DateTime) With {.Value = FillParameter(_DtFinValidite)},
                New SqlParameter("@Notes", SqlDbType.VarChar, 1000) With {.Value = FillParameter(_Notes)}))
        End Function

#End Region

#Region " OnValidating "

        ''' <summary>
        ''' Validation avant sauvegarde de l'objet.
        ''' </summary>
        ''' <param name="e">Evénement de validation.</param>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            If (e Is Nothing) Then Throw New ArgumentNullException("e")

            MyBase.OnValidating(e)

            ' The rules form one ElseIf chain, so only the first failing rule is reported and
            ' clears Validated; later rules, including the database check, run only when every
            ' earlier one passes.
            If (String.IsNullOrEmpty(CodeEtablissementEquarissage)) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'identifiant de l'établissement d'équarissage est obligatoire !")
                e.Validated = False

            ElseIf (String.IsNullOrEmpty(NomDocument)) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nom du document d'équarissage est obligatoire !")
                e.Validated = False

            ElseIf (String.IsNullOrEmpty(CheminDocument)) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le chemin du document d'équarissage est obligatoire !")
                e.Validated = False

            ElseIf (DateDebutValidite = [Date].MinValue) Then
                Call UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité du document d'équarissage est obligatoire !")
                e.Validated = False

            ElseIf (DateFinValidite <> [Date].MinValue AndAlso DateFinValidite < DateDebutValidite) Then
                ' The end date is checked only when set, and an end equal to the start passes
                ' because the test is strictly less than. Example: start 1 March with end 1 March
                ' is accepted, end 28 February is refused.
                Call UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin d'activité ne peut être inférieure à la date de début d'activité")
                e.Validated = False

            ElseIf (EquarissageDocument.EstIncoherent(Me)) Then
                ' This is the only rule that reaches the database; placed last, it always receives
                ' a non-empty code, a start date and an end that is either unset or not before the
                ' start.
                Call UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce document est incompatible avec l'établissement d'équarissage auquel il est rattachée !")
                e.Validated = False

            End If

        End Sub

#End Region

#Region " IdentiteEntiteMetier "

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The business identity is the database key rendered as a number string.
                Return IdDocument.ToNumberInvariantString
            End Get
        End Property

#End Region

#Region " TypeEntiteMetier "

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Document équarissage"
            End Get
        End Property

#End Region

#End Region

#Region " PROPRIETES "

        ''' <summary>
        ''' Identifiant interne du document (= Clé primaire en base de données).
        ''' </summary>
        Public ReadOnly Property IdDocument As Integer
            Get
                ' The key is held by the base entity; this only converts it to Integer.
                Return CInt(DatabasePrimaryKeyValue)
            End Get
        End Property

        ''' <summary>
        ''' Identifiant de l'établissement d'équarrissage
        ''' </summary>
        Public Property CodeEtablissementEquarissage() As String
            Get
                Return _CdEtabEquarissage
            End Get
            Set(ByVal value As String)
                ' Equal values leave before any notification, so reassigning the current value
                ' raises no change events.
                If (Object.Equals(_CdEtabEquarissage, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("CodeEtablissementEquarissage", "EtablissementEquarissage", "NomEtablissementEquarissage")
                _CdEtabEquarissage = value
                ' Changing the code also notifies EtablissementEquarissage and
                ' NomEtablissementEquarissage, both computed from it.
                OnPropertyChanged("CodeEtablissementEquarissage", "EtablissementEquarissage", "NomEtablissementEquarissage")
            End Set
        End Property

        ''' <summary>
        ''' Etablissement du document
        ''' </summary>
        Public ReadOnly Property EtablissementEquarissage() As EquarissageEtablissement
            Get
                ' Only the code is stored; the establishment is looked up on every access and is
                ' Nothing when the code matches no establishment.
                Return If(EquarissageEtablissement.EtablissementEquarissageExists(_CdEtabEquarissage),
                        EquarissageEtablissement.GetEtablissementEquarissage(_CdEtabEquarissage),
                        Nothing)
            End Get
        End Property

        Public ReadOnly Property NomEtablissementEquarissage() As String
            Get
                ' An unknown code yields the literal marker text rather than Nothing; each
                ' reference to EtablissementEquarissage repeats the lookup.
                Return If(EtablissementEquarissage Is Nothing,
                    "## ERROR ##",
                    EtablissementEquarissage.NomEtablissement)
            End Get
        End Property

        ''' <summary>
        ''' Nom du document
        ''' </summary>
        Public Property NomDocument() As String
            Get
                Return _NomDocument
            End Get
            Set(ByVal value As String)
                If (Object.Equals(_NomDocument, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("NomDocument")
                _NomDocument = value
                OnPropertyChanged("NomDocument")
            End Set
        End Property

        ''' <summary>
        ''' Chemin complet du document
        ''' </summary>
        Public Property CheminDocument() As String
            Get
                Return _CheminDocument
            End Get
            Set(ByVal value As String)
                If (Object.Equals(_CheminDocument, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("CheminDocument")
                _CheminDocument = value
                OnPropertyChanged("CheminDocument")
            End Set
        End Property

        ''' <summary>
        ''' Date de début de validité du document
        ''' </summary>
        Public Property DateDebutValidite() As Date
            Get
                Return _DtDebValidite
            End Get
            Set(ByVal value As Date)
                ' Object.Equals compares the full Date value, time of day included, so the same
                ' day at another time counts as a change.
                If (Object.Equals(_DtDebValidite, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("DateDebutValidite")
                _DtDebValidite = value
                OnPropertyChanged("DateDebutValidite")
            End Set
        End Property

        ''' <summary>
        ''' Date de fin de validité du document
        ''' </summary>
        Public Property DateFinValidite() As Date
            Get
                Return _DtFinValidite
            End Get
            Set(ByVal value As Date)
                If (Object.Equals(_DtFinValidite, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("DateFinValidite")
                _DtFinValidite = value
                OnPropertyChanged("DateFinValidite")
            End Set
        End Property

        ''' <summary>
        ''' Informations complémentaires (libres) relative au document
        ''' </summary>
        Public Property Notes() As String
            Get
                Return _Notes
            End Get
            Set(ByVal value As String)
                If (Object.Equals(_Notes, value)) Then REM //--> Pas de changement
                    Exit Property
                End If

                REM //--> Nouvelle valeur à affecter...
                OnPropertyChanging("Notes")
                _Notes = value
                OnPropertyChanged("Notes")
            End Set
        End Property

#End Region

#Region " LECTURE DES DONNEES "

        ''' <summary>Lecture des données.</summary>
        Private Shared Function ReadData(id As Integer) As DataRow
            Return NewEdeDataWorker.NewInstance.GetDataRow(
                CommandType.StoredProcedure,
                "ref.sp_get_EQUA_DOCUMENT_Id",
                New SqlParameter("@IdDocument", id))
        End Function

#End Region

#Region " METHODES METIERS "

        ''' <summary>Indique si les nouvelles valeurs de dates de validité du document équarissage sont applicables.</summary>
        ''' <param name="doc">Le document concerné.</param>
        <CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults")>
        Public Shared Function EstIncoherent(doc As EquarissageDocument) As Boolean
            If (doc Is Nothing) Then Throw New ArgumentNullException("doc")

            ' The code parameter is declared as varchar(10).
            Dim prmCdEtabEquarrissage As New SqlParameter("@CdEtabEquarissage", SqlDbType.VarChar, 10)
            Dim prmDateDebutDocument As New SqlParameter("@DtDebutValidite", SqlDbType.DateTime)
            Dim prmDateFinDocument As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)

            Dim sqlWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            prmCdEtabEquarrissage.Value = SqlServerWorker.FillParameter(doc.CodeEtablissementEquarissage)
            prmDateDebutDocument.Value = SqlServerWorker.FillParameter(doc.DateDebutValidite)
            ' For an open-ended document this is Date.MinValue, which lies outside the range of
            ' SQL Server datetime.
            prmDateFinDocument.Value = SqlServerWorker.FillParameter(doc.DateFinValidite)

            ' The scalar is read as a count: any value above zero marks the period as incoherent,
            ' zero or below as acceptable.
            Return CInt(sqlWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_EQUA_DOCUMENT", prmCdEtabEquarrissage, prmDateDebutDocument, prmDateFinDocument)) > 0

        End Function

#End Region

    End Class

End Namespace
