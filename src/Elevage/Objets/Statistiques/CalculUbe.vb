Option Explicit On
Option Infer Off
Option Strict On

Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.Extensions
Imports Lordaren.Data
Imports System.Data
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace Elevage.Objets.Statistiques

    ''' <summary>Calcul des UBE des effectifs reproducteurs et engraissement d'un cheptel sur une année</summary>
    <Serializable()>
    Public NotInheritable Class CalculUbe
        Inherits BaseCalculUbe
        Implements ICopyable(Of CalculUbe)

#Region "Constructeur(s)"

        ''' <summary>Constructeur de l'entité métier à partir d'une ligne de données.</summary>
        ''' <param name="dRow">Ligne de données.</param>
        ''' <param name="rowPosition">Position de la ligne dans la collection d'origine.</param>
        ''' <exception cref="DuplicateNameException">Au moins une colonne dupliquée dans la requête de lecture.</exception>
        ''' <exception cref="ArgumentNullException">Colonne absente de la ligne de données.</exception>
        Private Sub New(dRow As DataRow, rowPosition As Integer)

            ' Private: instances are created only by Load from a database row.
            MyBase.New(dRow, rowPosition)

        End Sub

        ''' <summary>Constructeur de l'entité métier par désérialisation.</summary>
        ''' <param name="info">Données de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)

            MyBase.New(info, context)

        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>Sérialisation de cette instance de l'entité.</summary>
        ''' <param name="info">Info de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

#End Region

#Region "Copy"

        ''' <summary>Copier cet objet.</summary>
        ''' <returns>Copie conforme de cet objet.</returns>
        Public Shadows Function Copy() As CalculUbe Implements ICopyable(Of CalculUbe).Copy

            Return CType(CopyCore(), CalculUbe)

        End Function

#End Region

#Region "Méthodes d'instanciation"

        ''' <summary>Lire les données depuis la base.</summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' Re-reads the row using the current cheptel and year; ReadData dereferences both,
                ' so a reload needs both to be set.
                Return ReadData(NumeroCheptel, Annee)
            End Get
        End Property

        ''' <summary>Définir l'instance courante à partir des données fournies dans une ligne.</summary>
        ''' <param name="dRow">Ligne de données.</param>
        ''' <param name="rowPosition">Position de la ligne dans la collection d'origine.</param>
        ''' <exception cref="ArgumentNullException">L'argument est nul.</exception>
        ''' <exception cref="DuplicateNameException">Au moins une colonne dupliquée dans la requête de lecture.</exception>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, rowPosition As Integer)

            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            ' SetNumeroCheptel also derives the department, which is not read from the row. Each
            ' column must be non-null: CDec and CInt throw InvalidCastException on DBNull.
            MyBase.SetNumeroCheptel(New IdentifiantCheptel(dRow("CpCheptel").ToString(), dRow("NumCheptel").ToString()))
            MyBase.SetAnnee(New Annee(dRow("CdAnnee").ToString()))
            MyBase.SetCotisationBovine(CDec(dRow("CotisationBovine")))
            MyBase.SetCotisationOvine(CDec(dRow("CotisationOvine")))
            MyBase.SetCotisationCaprine(CDec(dRow("CotisationCaprine")))
            MyBase.SetNombreJoursVache(CInt(dRow("NbJoursVache")))
            MyBase.SetNombreJoursMale(CInt(dRow("NbJoursMale")))
            MyBase.SetNombreJoursGenisse(CInt(dRow("NbJoursGenisse")))
            MyBase.SetUbeVache(CDec(dRow("UbeVache")))
            MyBase.SetUbeAutresBovins(CDec(dRow("UbeAutresBovins")))
            MyBase.SetNombreOvinsLait(CInt(dRow("NbOvinsLait")))
            MyBase.SetNombreOvinsViande(CInt(dRow("NbOvinsViande")))
            MyBase.SetNombreOvinsEngraissement(CInt(dRow("NbOvinsEngrais")))
            MyBase.SetUbeOvinsReproducteurs(CDec(dRow("UbeOvinsRepro")))
            MyBase.SetUbeOvinsEngraissement(CDec(dRow("UbeOvinsEngrais")))
            MyBase.SetNombreCaprinsLait(CInt(dRow("NbCaprinsLait")))
            MyBase.SetNombreCaprinsViande(CInt(dRow("NbCaprinsViande")))
            MyBase.SetNombreCaprinsEngraissement(CInt(dRow("NbCaprinsEngrais")))
            MyBase.SetUbeCaprinsReproducteurs(CDec(dRow("UbeCaprinsRepro")))
            MyBase.SetUbeCaprinsEngraissement(CDec(dRow("UbeCaprinsEngrais")))

        End Sub

#End Region

#Region "Propriétés publiques d'accès aux données"

        ''' <summary>Identifiant de l'entité métier.</summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Dim leAnnee As String = "????"
                If Annee IsNot Nothing Then
                    leAnnee = Annee.Notation4Chiffres
                End If
                ' Unlike the base implementation, this calls ToString on the cheptel directly and
                ' throws when no cheptel has been set.
                Return "{0} ({1})".ToFormatInvariant(NumeroCheptel.ToString(), leAnnee)
            End Get
        End Property

        ''' <summary>Nom usuel de l'entité métier.</summary>
        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Effectif calculé"
            End Get
        End Property

#End Region

#Region "Méthodes spécifiques de propriétés"

        ''' <summary>Lecture des données depuis la base.</summary>
        ''' <param name="numeroCheptel">Le Cheptel vigueur du calcul.</param>
        ''' <param name="an">L'année vigueur du calcul.</param>
        ''' <returns>Ligne de données OU <c>null</c>(<c>Nothing</c>) si pas de données.</returns>
        Private Shared Function ReadData(numeroCheptel As IdentifiantCheptel, an As Annee) As DataRow

            ' Lire la donnée dans la base.
            Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "stats.sp_get_CALCUL_UBE", New SqlParameter() {
                New SqlParameter("@CpCheptel", numeroCheptel.CodePays),
                New SqlParameter("@NumCheptel", numeroCheptel.Numero),
                New SqlParameter("@CdAnnee", an.Notation2Chiffres)})

        End Function


        ''' <summary>Création d'un objet de la classe "CalculUbe".</summary>
        ''' <param name="chept">Le Cheptel vigueur du calcul.</param>
        ''' <param name="an">L'année vigueur du calcul.</param>
        ''' <returns>Objet de calcul des UBE.</returns>
        ''' <exception cref="ArgumentNullException">L'argument est nul.</exception>
        Public Shared Function Load(chept As Cheptel, an As Annee) As CalculUbe

            ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
            ArgumentNullException.ThrowIfNull(an, NameOf(an))

            ' Delegates to the overload below with the cheptel's number.
            Return Load(chept.NumeroCheptel, an)

        End Function


        ''' <summary>Création d'un objet de la classe "CalculUbe".</summary>
        ''' <param name="numeroCheptel">Le Cheptel vigueur du calcul.</param>
        ''' <param name="an">L'année vigueur du calcul.</param>
        ''' <returns>Objet de calcul des UBE.</returns>
        ''' <exception cref="ArgumentNullException">L'argument est nul.</exception>
        Public Shared Function Load(numeroCheptel As IdentifiantCheptel, an As Annee) As CalculUbe

            ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
            ArgumentNullException.ThrowIfNull(an, NameOf(an))

            Dim dRow As DataRow = ReadData(numeroCheptel, an)
            ' Callers must handle Nothing when the procedure returns no row for this cheptel and
            ' year.
            If dRow IsNot Nothing Then
                ' The row position is always 1, since only a single row is read.
                Return New CalculUbe(dRow, 1)
            End If

            Return Nothing

        End Function

#End Region

    End Class
End Namespace
