' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.References

    ''' <summary>Année civile, du 1er janvier au 31 décembre.</summary>
    <Serializable()>
    Public NotInheritable Class Annee
        Inherits Periode

        Public Sub New(anneeNumber As Integer)
            MyBase.New(New Date(Verifier(anneeNumber), 1, 1), New Date(anneeNumber, 12, 31))
        End Sub

        ''' <summary>Année de la date donnée.</summary>
        Public Sub New(jour As Date)
            Me.New(jour.Year)
        End Sub

        ''' <summary>
        ''' Code année sur 4 chiffres ("2024") ou sur 2 chiffres comme en base (CdAnnee) : "00" à "49" donnent
        ''' 2000 à 2049, "50" à "99" donnent 1950 à 1999.
        ''' </summary>
        Public Sub New(codeAnnee As String)
            Me.New(Analyser(codeAnnee))
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Shared Function Verifier(anneeNumber As Integer) As Integer
            If anneeNumber < 1 OrElse anneeNumber > 9999 Then
                Throw New ArgumentOutOfRangeException(NameOf(anneeNumber), anneeNumber, "L'année doit être comprise entre 1 et 9999.")
            End If
            Return anneeNumber
        End Function

        Private Shared Function Analyser(codeAnnee As String) As Integer
            ArgumentNullException.ThrowIfNull(codeAnnee)
            Dim texte As String = codeAnnee.Trim()
            Dim n As Integer
            If Not Integer.TryParse(texte, NumberStyles.None, CultureInfo.InvariantCulture, n) Then
                Throw New FormatException("Code année invalide : '" & codeAnnee & "'.")
            End If
            If texte.Length <= 2 Then n += If(n < 50, 2000, 1900)
            Return n
        End Function

        Public ReadOnly Property AnneeNumber As Integer
            Get
                Return PremierJour.Year
            End Get
        End Property

        ''' <summary>Les deux derniers chiffres de l'année ("24" pour 2024).</summary>
        Public ReadOnly Property Notation2Chiffres As String
            Get
                Return (AnneeNumber Mod 100).ToString("00", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>L'année sur quatre chiffres ("2024").</summary>
        Public ReadOnly Property Notation4Chiffres As String
            Get
                Return AnneeNumber.ToString("0000", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Notation4Chiffres
        End Function

#Region "Opérateurs"

        Public Shared Operator =(an1 As Annee, an2 As Annee) As Boolean
            If an1 Is Nothing Then Return an2 Is Nothing
            Return an1.Equals(an2)
        End Operator

        Public Shared Operator <>(an1 As Annee, an2 As Annee) As Boolean
            Return Not an1 = an2
        End Operator

        Public Shared Operator <(an1 As Annee, an2 As Annee) As Boolean
            Return Comparer(Of Periode).Default.Compare(an1, an2) < 0
        End Operator

        Public Shared Operator >(an1 As Annee, an2 As Annee) As Boolean
            Return Comparer(Of Periode).Default.Compare(an1, an2) > 0
        End Operator

        Public Shared Operator <=(an1 As Annee, an2 As Annee) As Boolean
            Return Comparer(Of Periode).Default.Compare(an1, an2) <= 0
        End Operator

        Public Shared Operator >=(an1 As Annee, an2 As Annee) As Boolean
            Return Comparer(Of Periode).Default.Compare(an1, an2) >= 0
        End Operator

        ' Comparaisons avec un numéro d'année (Campagne > 2008...) : une année Nothing n'est égale à aucun numéro.

        Public Shared Operator =(an As Annee, anneeNumber As Integer) As Boolean
            Return an IsNot Nothing AndAlso an.AnneeNumber = anneeNumber
        End Operator

        Public Shared Operator <>(an As Annee, anneeNumber As Integer) As Boolean
            Return Not an = anneeNumber
        End Operator

        Public Shared Operator <(an As Annee, anneeNumber As Integer) As Boolean
            Return Numero(an) < anneeNumber
        End Operator

        Public Shared Operator >(an As Annee, anneeNumber As Integer) As Boolean
            Return Numero(an) > anneeNumber
        End Operator

        Public Shared Operator <=(an As Annee, anneeNumber As Integer) As Boolean
            Return Numero(an) <= anneeNumber
        End Operator

        Public Shared Operator >=(an As Annee, anneeNumber As Integer) As Boolean
            Return Numero(an) >= anneeNumber
        End Operator

        ''' <summary>Nouvelle année décalée de nombre années (Campagne - 1 = l'année précédente).</summary>
        Public Shared Operator +(an As Annee, nombre As Integer) As Annee
            Return New Annee(Numero(an) + nombre)
        End Operator

        Public Shared Operator -(an As Annee, nombre As Integer) As Annee
            Return New Annee(Numero(an) - nombre)
        End Operator

        Private Shared Function Numero(an As Annee) As Integer
            ArgumentNullException.ThrowIfNull(an)
            Return an.AnneeNumber
        End Function

#End Region

    End Class

    ''' <summary>Liste d'années (par exemple les années auxquelles un modèle d'édition s'applique).</summary>
    <Serializable()>
    Public Class AnneeCollection
        Inherits List(Of Annee)

        Public Sub New()
        End Sub

        Public Sub New(annees As IEnumerable(Of Annee))
            MyBase.New(annees)
        End Sub

    End Class

End Namespace
