Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets
Imports GallaTor.UI.Core
Imports Lordaren.Objets
Imports GallaTor.Data
Imports GallaTor.Maths
Imports GallaTor.Extensions
Imports System.Collections.ObjectModel

Namespace Elevage.Objets.Statistiques
''' <summary>Classe abstraite de calcul d'effectifs permettant de calculer l'ensemble des effectifs des animaux de production.</summary>
<Serializable()>
Public MustInherit Class BaseCalculUbe

    ' Descendance de l'entité NewEdeUpdatableDataEntity permettant la sérialisation et la mise à jour.
    Inherits NewEdeUpdatableDataEntity


#Region "Propriétés du calcul d'UBE"

    ''' <summary>Référence du cheptel.</summary>
    Private _NumeroCheptel As IdentifiantCheptel

    ''' <summary>Année d'appréciation.</summary>
    Private _Annee As Annee

    ''' <summary>Cotisation "Bovine" de l'année appréciée.</summary>
    Private _CotisationBovine As Decimal

    ''' <summary>Cotisation "Ovine" de l'année appréciée.</summary>
    Private _CotisationOvine As Decimal

    ''' <summary>Cotisation "Caprine" de l'année appréciée.</summary>
    Private _CotisationCaprine As Decimal

    ''' <summary>Nombre de journées des vaches allaitantes.</summary>
    Private _NbJoursVache As Integer

    ''' <summary>Nombre de journées des males.</summary>
    Private _NbJoursMale As Integer

    ''' <summary>Nombre de journées des génisses.</summary>
    Private _NbJoursGenisse As Integer

    ''' <summary>UBE vache allaitantes.</summary>
    Private _UbeVache As Decimal

    ''' <summary>UBE Autres bovins.</summary>
    Private _UbeAutresBovins As Decimal

    ''' <summary>Effectifs ovins laitiers.</summary>
    Private _NbOvinsLait As Integer

    ''' <summary>Effectifs ovins viandes.</summary>
    Private _NbOvinsViande As Integer

    ''' <summary>Effectifs ovins engraissement.</summary>
    Private _NbOvinsEngrais As Integer

    ''' <summary>UBE Ovins.</summary>
    Private _UbeOvinsRepro As Decimal

    ''' <summary>UBE Ovins.</summary>
    Private _UbeOvinsEngrais As Decimal

    ''' <summary>Effectifs caprins laitiers.</summary>
    Private _NbCaprinsLait As Integer

    ''' <summary>Effectifs caprins viandes.</summary>
    Private _NbCaprinsViande As Integer

    ''' <summary>Effectifs caprins engraissement.</summary>
    Private _NbCaprinsEngrais As Integer

    ''' <summary>UBE Caprins.</summary>
    Private _UbeCaprinsRepro As Decimal

    ''' <summary>UBE Caprins.</summary>
    Private _UbeCaprinsEngrais As Decimal

    ''' <summary>Département.</summary>
    Private _Departement As Departement

#End Region

#Region "Constructeurs"

    ''' <summary>Constructeur par défaut.</summary>
    Protected Sub New()
        ' Leaves every field at its default, so validation fails until a cheptel and a year have
        ' been set.
        MyBase.New()
    End Sub

    ''' <summary>Constructeur de l'entité métier à partir d'une ligne de données.</summary>
    ''' <param name="dRow">Ligne de données.</param>
    ''' <param name="rowPosition">Position de la ligne dans la collection d'origine.</param>
    ''' <exception cref="DuplicateNameException">Au moins une colonne dupliquée dans la requête de lecture.</exception>
    ''' <exception cref="ArgumentNullException">Colonne absente de la ligne de données.</exception>
    Protected Sub New(dRow As DataRow, rowPosition As Integer)

        MyBase.New(dRow, rowPosition)

    End Sub

    ''' <summary>Constructeur de l'entité métier à partir d'une ligne de données.</summary>
    ''' <param name="dRow">Ligne de données.</param>
    ''' <param name="rowPosition">Position de la ligne dans la collection d'origine.</param>
    ''' <param name="bNoDatastateChangeToPersistant">Pas de changement automatique dans l'état en CT_Persistant.</param>
    ''' <exception cref="DuplicateNameException">Au moins une colonne dupliquée dans la requête de lecture.</exception>
    ''' <exception cref="ArgumentNullException">Colonne absente de la ligne de données.</exception>
    Protected Sub New(dRow As DataRow, rowPosition As Integer, bNoDatastateChangeToPersistant As Boolean)

        MyBase.New(dRow, rowPosition, bNoDatastateChangeToPersistant)

    End Sub

    ''' <summary>Constructeur de l'entité métier par désérialisation.</summary>
    ''' <param name="info">Données de la sérialisation.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)

        ' This class reads nothing from info itself; its own fields are restored only through
        ' InternalDeserializeOwnedData.
        MyBase.New(info, context)

    End Sub

#End Region

#Region "Sérialisation"

    ''' <summary>Sérialisation de cette instance de l'entité.</summary>
    ''' <param name="info">Info de la sérialisation.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)

        ' Adds nothing to info; the fields of this class travel only through
        ' InternalSerializeOwnedData.
        MyBase.GetObjectData(info, context)

    End Sub

    ''' <summary>Sérialisation des données de l'entité métier elle-même.</summary>
    ''' <param name="writer">Writer de sérialisation.</param>
    ''' <param name="context">Contexte des appels de sérialisation.</param>
    ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

        ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

        ' Effectuer le comportement de base.
        MyBase.InternalSerializeOwnedData(writer, context)

        ' The writes below must stay in exactly the same order and with the same types as the
        ' reads in InternalDeserializeOwnedData. Inserting, removing or moving a field on one side
        ' only shifts every later value, so both sides change together and previously serialized
        ' data no longer reads back.
        With writer

            ' Serialiser le contenu de cette classe.
            .WriteObject(_NumeroCheptel)
            .WriteObject(_Annee)
            .WriteOptimized(_CotisationBovine)
            .WriteOptimized(_CotisationOvine)
            .WriteOptimized(_CotisationCaprine)
            .WriteOptimized(_NbJoursVache)
            .WriteOptimized(_NbJoursMale)
            .WriteOptimized(_NbJoursGenisse)
            .WriteOptimized(_UbeVache)
            .WriteOptimized(_UbeAutresBovins)
            .WriteOptimized(_NbOvinsLait)
            .WriteOptimized(_NbOvinsViande)
            .WriteOptimized(_NbOvinsEngrais)
            .WriteOptimized(_UbeOvinsRepro)
            .WriteOptimized(_UbeOvinsEngrais)
            .WriteOptimized(_NbCaprinsLait)
            .WriteOptimized(_NbCaprinsViande)
            .WriteOptimized(_NbCaprinsEngrais)
            .WriteOptimized(_UbeCaprinsRepro)
            .WriteOptimized(_UbeCaprinsEngrais)
            ' The department travels as its Int32 value, so renumbering the Departement
            ' enumeration changes the meaning of already serialized data.
            .WriteOptimized(CInt(_Departement))

        End With

    End Sub

    ''' <summary>Désérialisation des données de cette entité métier.</summary>
    ''' <param name="reader">Reader de désérialisation.</param>
    ''' <param name="context">Contexte des appels de sérialisation.</param>
    ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

        ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

        ' The base data is read before this class's fields, in the same order as it is written.
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader

            _NumeroCheptel = CType(.ReadObject(), IdentifiantCheptel)
            _Annee = CType(.ReadObject(), Annee)
            _CotisationBovine = .ReadOptimizedDecimal()
            _CotisationOvine = .ReadOptimizedDecimal()
            _CotisationCaprine = .ReadOptimizedDecimal()
            _NbJoursVache = .ReadOptimizedInt32()
            _NbJoursMale = .ReadOptimizedInt32()
            _NbJoursGenisse = .ReadOptimizedInt32()
            _UbeVache = .ReadOptimizedDecimal()
            _UbeAutresBovins = .ReadOptimizedDecimal()
            _NbOvinsLait = .ReadOptimizedInt32()
            _NbOvinsViande = .ReadOptimizedInt32()
            _NbOvinsEngrais = .ReadOptimizedInt32()
            _UbeOvinsRepro = .ReadOptimizedDecimal()
            _UbeOvinsEngrais = .ReadOptimizedDecimal()
            _NbCaprinsLait = .ReadOptimizedInt32()
            _NbCaprinsViande = .ReadOptimizedInt32()
            _NbCaprinsEngrais = .ReadOptimizedInt32()
            _UbeCaprinsRepro = .ReadOptimizedDecimal()
            _UbeCaprinsEngrais = .ReadOptimizedDecimal()
            ' CType from Int32 to an enumeration does no range check, so an unknown number becomes
            ' an undefined Departement value instead of failing.
            _Departement = CType(.ReadOptimizedInt32, Departement)

        End With

    End Sub

#End Region

#Region "Validations"

    ''' <summary>Validation spécifique de la classe d'entité métier.</summary>
    ''' <param name="e">Arguments de l'événement.</param>
    ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

        ArgumentNullException.ThrowIfNull(e, NameOf(e))

        ' Each check returns at its first failure, so only one warning is shown per pass, in the
        ' order cheptel, year, department.
        MyBase.OnValidating(e)

        If _NumeroCheptel Is Nothing OrElse Not _NumeroCheptel.IsValid Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un numéro du cheptel doit être défini et valide pour ce calcul d'UBE !")
            e.Validated = False
            Return
        End If

        If _Annee Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une année doit être définie pour ce calcul d'UBE !")
            e.Validated = False
            Return
        End If

        ' SetNumeroCheptel derives the department from the cheptel number, so this fails whenever
        ' that derivation yields NonDefini, even for a cheptel that passed the check above.
        If _Departement = GallaTor.Objets.References.Departement.NonDefini Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le département doit être définie pour ce calcul d'UBE !")
            e.Validated = False
            Return
        End If

    End Sub

#End Region

#Region "Enregistrement"

    ''' <summary>Enregistrement du calcul d'UBE dans la base, selon le mode de mise à jour.</summary>
    ''' <param name="mode">Mode de mise à jour (I, U ou D).</param>
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean

        '//Exécution de la requête.
        Dim QryResult As QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "stats.Action_CALCUL_UBE",
            New SqlParameter("@MODE", FillParameter(mode)),
            New SqlParameter("@CpCheptel", FillParameter(_NumeroCheptel.CodePays)),
            New SqlParameter("@NumCheptel", FillParameter(_NumeroCheptel.Numero)),
            New SqlParameter("@CdAnnee", FillParameter(_Annee.Notation2Chiffres)),
            New SqlParameter("@CotisationBovine", FillParameter(_CotisationBovine)),
            New SqlParameter("@CotisationOvine", FillParameter(_CotisationOvine)),
            New SqlParameter("@CotisationCaprine", FillParameter(_CotisationCaprine)),
            New SqlParameter("@NbJoursVache", FillParameter(_NbJoursVache)),
            New SqlParameter("@NbJoursMale", FillParameter(_NbJoursMale)),
            New SqlParameter("@NbJoursGenisse", FillParameter(_NbJoursGenisse)),
            New SqlParameter("@UbeVache", FillParameter(_UbeVache)),
            New SqlParameter("@UbeAutresBovins", FillParameter(_UbeAutresBovins)),
            New SqlParameter("@NbOvinsLait", FillParameter(_NbOvinsLait)),
            New SqlParameter("@NbOvinsViande", FillParameter(_NbOvinsViande)),
            New SqlParameter("@NbOvinsEngrais", FillParameter(_NbOvinsEngrais)),
            New SqlParameter("@UbeOvinsRepro", FillParameter(_UbeOvinsRepro)),
            New SqlParameter("@UbeOvinsEngrais", FillParameter(_UbeOvinsEngrais)),
            New SqlParameter("@NbCaprinsLait", FillParameter(_NbCaprinsLait)),
            New SqlParameter("@NbCaprinsViande", FillParameter(_NbCaprinsViande)),
            New SqlParameter("@NbCaprinsEngrais", FillParameter(_NbCaprinsEngrais)),
            New SqlParameter("@UbeCaprinsRepro", FillParameter(_UbeCaprinsRepro)),
            New SqlParameter("@UbeCaprinsEngrais", FillParameter(_UbeCaprinsEngrais)))
        Return ProcessEntityWithUpdateResults(QryResult)

    End Function

#End Region

#Region "Propriétés publiques d'accès aux données"

    ''' <summary>Identifiant de l'entité métier.</summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            ' A missing year shows as "????", so the identity can still be built before the year
            ' is set.
            Dim leAnnee As String = "????"
            If _Annee IsNot Nothing Then
                leAnnee = _Annee.Notation4Chiffres
            End If
            Return "{0} ({1})".ToFormatInvariant(_NumeroCheptel, leAnnee)
        End Get
    End Property

    ''' <summary>Nom usuel de l'entité métier.</summary>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Effectif calculé"
        End Get
    End Property

    ''' <summary>Numéro du cheptel.</summary>
    Public ReadOnly Property NumeroCheptel As IdentifiantCheptel
        Get
            Return _NumeroCheptel
        End Get
    End Property

    ''' <summary>Numéro complet d'exploitation "pays / numéro tiers".</summary>
    Public ReadOnly Property NumeroCheptelComplet As String
        Get
            ' Assumes a cheptel has been set; with none, this throws NullReferenceException
            ' instead of returning an empty string.
            Return _NumeroCheptel.ToString()
        End Get
    End Property

    ''' <summary>L'année sur laquelle se porte le calcul d'UBE.</summary>
    Public ReadOnly Property Annee As Annee
        Get
            Return _Annee
        End Get
    End Property

    ''' <summary>UBE de la cotisation "Bovine".</summary>
    Public ReadOnly Property CotisationBovine As Decimal
        Get
            Return _CotisationBovine
        End Get
    End Property

    ''' <summary>UBE de la cotisation "Ovine".</summary>
    Public ReadOnly Property CotisationOvine As Decimal
        Get
            Return _CotisationOvine
        End Get
    End Property

    ''' <summary>UBE de la cotisation "Caprine".</summary>
    Public ReadOnly Property CotisationCaprine As Decimal
        Get
            Return _CotisationCaprine
        End Get
    End Property

    ''' <summary>Nombre de journées vaches</summary>
    Public ReadOnly Property NombreJoursVache As Integer
        Get
            Return _NbJoursVache
        End Get
    End Property

    ''' <summary>Nombre de journées génisses</summary>
    Public ReadOnly Property NombreJoursGenisse As Integer
        Get
            Return _NbJoursGenisse
        End Get
    End Property

    ''' <summary>Nombre de journées Male</summary>
    Public ReadOnly Property NombreJoursMale As Integer
        Get
            Return _NbJoursMale
        End Get
    End Property

    ''' <summary>UBE Vache</summary>
    Public ReadOnly Property UbeVache As Decimal
        Get
            Return _UbeVache
        End Get
    End Property

    ''' <summary>UBE autres bovins.</summary>
    Public ReadOnly Property UbeAutresBovins As Decimal
        Get
            Return _UbeAutresBovins
        End Get
    End Property

    ''' <summary>Nombre d'ovins laitiers.</summary>
    Public ReadOnly Property NombreOvinsLait As Integer
        Get
            Return _NbOvinsLait
        End Get
    End Property

    ''' <summary>Nombre d'ovins viandes.</summary>
    Public ReadOnly Property NombreOvinsViande As Integer
        Get
            Return _NbOvinsViande
        End Get
    End Property

    ''' <summary>Nombre d'ovins en engraissement.</summary>
    Public ReadOnly Property NombreOvinsEngraissement As Integer
        Get
            Return _NbOvinsEngrais
        End Get
    End Property

    ''' <summary>UBE des ovins reproducteurs.</summary>
    Public ReadOnly Property UbeOvinsReproducteurs As Decimal
        Get
            Return _UbeOvinsRepro
        End Get
    End Property

    ''' <summary>UBE des ovins en engraissement.</summary>
    Public ReadOnly Property UbeOvinsEngraissement As Decimal
        Get
            Return _UbeOvinsEngrais
        End Get
    End Property

    ''' <summary>Nombre de caprins laitiers.</summary>
    Public ReadOnly Property NombreCaprinsLait As Integer
        Get
            Return _NbCaprinsLait
        End Get
    End Property

    ''' <summary>Nombre de caprins viandes.</summary>
    Public ReadOnly Property NombreCaprinsViande As Integer
        Get
            Return _NbCaprinsViande
        End Get
    End Property

    ''' <summary>Nombre de caprins en engraissement.</summary>
    Public ReadOnly Property NombreCaprinsEngraissement As Integer
        Get
            Return _NbCaprinsEngrais
        End Get
    End Property

    ''' <summary>UBE des caprins reproducteurs.</summary>
    Public ReadOnly Property UbeCaprinsReproducteurs As Decimal
        Get
            Return _UbeCaprinsRepro
        End Get
    End Property

    ''' <summary>UBE des caprins en engraissement.</summary>
    Public ReadOnly Property UbeCaprinsEngraissement As Decimal
        Get
            Return _UbeCaprinsEngrais
        End Get
    End Property


    ''' <summary>Numéro du département</summary>
    Public ReadOnly Property Departement As Departement
        Get
            Return _Departement
        End Get
    End Property

    ''' <summary>Département du cheptel dans l'année appréciée.</summary>
    Public ReadOnly Property LibelleDepartement As String
        Get
            Return _Departement.ToDepartementString()
        End Get
    End Property

#End Region

#Region "Méthodes d'assignation des données"

    ''' <summary>Positionner le cheptel vigueur du calcul des UBE.</summary>
    ''' <param name="value">Le numéro du Cheptel.</param>
    ''' <exception cref="System.ArgumentNullException">Paramètre invalide.</exception>
    Protected Sub SetNumeroCheptel(value As IdentifiantCheptel)

        ' Nothing is rejected here because the department is derived from this value on the next
        ' lines.
        ArgumentNullException.ThrowIfNull(value, NameOf(value))

        ' The cheptel and the department change together, so both names are announced. The
        ' department is never set on its own: outside deserialization it always follows the
        ' cheptel set here.
        OnPropertyChanging("NumeroCheptel", "Departement")
        _NumeroCheptel = value
        _Departement = value.ToDepartement()
        OnPropertyChanged("NumeroCheptel", "Departement")

    End Sub

    ''' <summary>Positionner l'année d'appréciation des UBE.</summary>
    ''' <param name="value">L'année.</param>
    Protected Sub SetAnnee(value As Annee)

        ' Unlike the cheptel, Nothing is accepted here; a missing year is caught only by
        ' OnValidating.
        OnPropertyChanging("Annee")
        _Annee = value
        OnPropertyChanged("Annee")

    End Sub

    ''' <summary>Positionner le montant de la cotisation "Bovine".</summary>
    ''' <param name="value">Le montant de la cotisation.</param>
    Protected Sub SetCotisationBovine(value As Decimal)

        ' These setters store the value as given, with no range check, so negative amounts or
        ' counts pass through.
        OnPropertyChanging("CotisationBovine")
        _CotisationBovine = value
        OnPropertyChanged("CotisationBovine")

    End Sub

    ''' <summary>Positionner le montant de la cotisation "Ovine".</summary>
    ''' <param name="value">Le montant de la cotisation.</param>
    Protected Sub SetCotisationOvine(value As Decimal)

        OnPropertyChanging("CotisationOvine")
        _CotisationOvine = value
        OnPropertyChanged("CotisationOvine")

    End Sub

    ''' <summary>Positionner le montant de la cotisation "Caprine".</summary>
    ''' <param name="value">Le montant de la cotisation.</param>
    Protected Sub SetCotisationCaprine(value As Decimal)

        OnPropertyChanging("CotisationCaprine")
        _CotisationCaprine = value
        OnPropertyChanged("CotisationCaprine")

    End Sub


    ''' <summary>Positionner le nombre de journées vache.</summary>
    ''' <param name="value">Le nombre de journées vaches.</param>
    Protected Sub SetNombreJoursVache(value As Integer)

        OnPropertyChanging("NombreJoursVache")
        _NbJoursVache = value
        OnPropertyChanged("NombreJoursVache")

    End Sub

    ''' <summary>Positionner le nombre de journées génisse.</summary>
    ''' <param name="value">Le nombre de journées génisses.</param>
    Protected Sub SetNombreJoursGenisse(value As Integer)

        OnPropertyChanging("NombreJoursGenisse")
        _NbJoursGenisse = value
        OnPropertyChanged("NombreJoursGenisse")

    End Sub

    ''' <summary>Positionner le nombre de journées Male.</summary>
    ''' <param name="value">Le nombre de journées Males.</param>
    Protected Sub SetNombreJoursMale(value As Integer)

        OnPropertyChanging("NombreJoursMale")
        _NbJoursMale = value
        OnPropertyChanged("NombreJoursMale")

    End Sub

    ''' <summary>Positionner l'UBE Vaches.</summary>
    ''' <param name="value">L'UBE des vaches.</param>
    Protected Sub SetUbeVache(value As Decimal)

        OnPropertyChanging("UbeVache")
        _UbeVache = value
        OnPropertyChanged("UbeVache")

    End Sub

    ''' <summary>Positionner l'UBE des autres bovins.</summary>
    ''' <param name="value">L'UBE des autres bovins.</param>
    Protected Sub SetUbeAutresBovins(value As Decimal)

        OnPropertyChanging("UbeAutresBovins")
        _UbeAutresBovins = value
        OnPropertyChanged("UbeAutresBovins")

    End Sub

    ''' <summary>Positionner le nombre d'ovins laitiers.</summary>
    ''' <param name="value">Le nombre d'ovins laitiers.</param>
    Protected Sub SetNombreOvinsLait(value As Integer)

        OnPropertyChanging("NombreOvinsLait")
        _NbOvinsLait = value
        OnPropertyChanged("NombreOvinsLait")

    End Sub

    ''' <summary>Positionner le nombre d'ovins viandes.</summary>
    ''' <param name="value">Le nombre d'ovins viandes.</param>
    Protected Sub SetNombreOvinsViande(value As Integer)

        OnPropertyChanging("NombreOvinsViande")
        _NbOvinsViande = value
        OnPropertyChanged("NombreOvinsViande")

    End Sub

    ''' <summary>Positionner le nombre d'ovins en engrassement.</summary>
    ''' <param name="value">Le nombre d'ovins engraissement.</param>
    Protected Sub SetNombreOvinsEngraissement(value As Integer)

        ' The notified name is that of the public property, not of the field; it must match the
        ' property name for change notification to reach listeners.
        OnPropertyChanging("NombreOvinsEngraissement")
        _NbOvinsEngrais = value
        OnPropertyChanged("NombreOvinsEngraissement")

    End Sub

    ''' <summary>Positionner l'UBE des ovins reproducteurs.</summary>
    ''' <param name="value">L'UBE des ovins reproducteurs.</param>
    Protected Sub SetUbeOvinsReproducteurs(value As Decimal)

        OnPropertyChanging("UbeOvinsReproducteurs")
        _UbeOvinsRepro = value
        OnPropertyChanged("UbeOvinsReproducteurs")

    End Sub

    ''' <summary>Positionner l'UBE des ovins en engraissement.</summary>
    ''' <param name="value">L'UBE des ovins engraissement.</param>
    Protected Sub SetUbeOvinsEngraissement(value As Decimal)

        OnPropertyChanging("UbeOvinsEngraissement")
        _UbeOvinsEngrais = value
        OnPropertyChanged("UbeOvinsEngraissement")

    End Sub

    ''' <summary>Positionner le nombre de caprin laitiers.</summary>
    ''' <param name="value">Le nombre de caprin laitiers.</param>
    Protected Sub SetNombreCaprinsLait(value As Integer)

        OnPropertyChanging("NombreCaprinsLait")
        _NbCaprinsLait = value
        OnPropertyChanged("NombreCaprinsLait")

    End Sub

    ''' <summary>Positionner le nombre de caprin viandes.</summary>
    ''' <param name="value">Le nombre de caprin viandes.</param>
    Protected Sub SetNombreCaprinsViande(value As Integer)

        OnPropertyChanging("NombreCaprinsViande")
        _NbCaprinsViande = value
        OnPropertyChanged("NombreCaprinsViande")

    End Sub

    ''' <summary>Positionner le nombre de caprin en engrassement.</summary>
    ''' <param name="value">Le nombre de caprin engraissement.</param>
    Protected Sub SetNombreCaprinsEngraissement(value As Integer)

        OnPropertyChanging("NombreCaprinsEngraissement")
        _NbCaprinsEngrais = value
        OnPropertyChanged("NombreCaprinsEngraissement")

    End Sub

    ''' <summary>Positionner l'UBE des caprins reproducteurs.</summary>
    ''' <param name="value">L'UBE des caprins reproducteurs.</param>
    Protected Sub SetUbeCaprinsReproducteurs(value As Decimal)

        OnPropertyChanging("UbeCaprinsReproducteurs")
        _UbeCaprinsRepro = value
        OnPropertyChanged("UbeCaprinsReproducteurs")

    End Sub

    ''' <summary>Positionner l'UBE des caprins en engraissement.</summary>
    ''' <param name="value">L'UBE des caprins engraissement.</param>
    Protected Sub SetUbeCaprinsEngraissement(value As Decimal)

        OnPropertyChanging("UbeCaprinsEngraissement")
        _UbeCaprinsEngrais = value
        OnPropertyChanged("UbeCaprinsEngraissement")

    End Sub


#End Region

End Class
End Namespace
