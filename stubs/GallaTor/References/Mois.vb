' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.References

    ''' <summary>Mois de l'année. Annee et Toutes désignent tous deux l'année entière.</summary>
    Public Enum NomMois
        Janvier = 1
        Fevrier = 2
        Mars = 3
        Avril = 4
        Mai = 5
        Juin = 6
        Juillet = 7
        Aout = 8
        Septembre = 9
        Octobre = 10
        Novembre = 11
        Decembre = 12
        Annee = 13
        Toutes = Annee
    End Enum

    ''' <summary>
    ''' Place d'une période par rapport à aujourd'hui. MoisCourant est un autre nom de Actuel (le mois en cours) ;
    ''' MoisCourantSansRecul est un autre nom de Futur : un mois pas encore commencé, sur lequel on n'a aucun recul.
    ''' </summary>
    Public Enum SituationTemporelle
        Passe = -1
        Actuel = 0
        Futur = 1
        MoisCourant = Actuel
        MoisCourantSansRecul = Futur
    End Enum

    ''' <summary>Mois d'une année, du premier au dernier jour du mois. ToString donne "yyyyMM" (AnneeMois).</summary>
    <Serializable()>
    Public NotInheritable Class Mois
        Inherits Periode

        Public Sub New(annee As Integer, mois As Integer)
            MyBase.New(New Date(annee, mois, 1), New Date(annee, mois, Date.DaysInMonth(annee, mois)))
        End Sub

        ''' <summary>Depuis le texte des colonnes Annee (2 ou 4 chiffres) et Mois (numéro "3" ou "03", ou nom "Mars").</summary>
        Public Sub New(annee As String, mois As String)
            Me.New(New Annee(annee).AnneeNumber, AnalyserMois(mois))
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Shared Function AnalyserMois(mois As String) As Integer
            ArgumentNullException.ThrowIfNull(mois)
            Dim n As Integer
            If Integer.TryParse(mois.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, n) Then Return n
            Dim nom As NomMois
            If [Enum].TryParse(mois.Trim(), True, nom) AndAlso nom >= NomMois.Janvier AndAlso nom <= NomMois.Decembre Then Return nom
            Throw New FormatException("Mois invalide : '" & mois & "'.")
        End Function

        Public ReadOnly Property Annee As Annee
            Get
                Return New Annee(PremierJour.Year)
            End Get
        End Property

        Public ReadOnly Property NumeroMois As NomMois
            Get
                Return CType(PremierJour.Month, NomMois)
            End Get
        End Property

        ''' <summary>Passe, Actuel (= MoisCourant) ou Futur (= MoisCourantSansRecul) selon la date du jour.</summary>
        Public ReadOnly Property Situation As SituationTemporelle
            Get
                Dim aujourdhui As Date = Date.Today
                Dim ecart As Integer = (PremierJour.Year * 12 + PremierJour.Month) - (aujourdhui.Year * 12 + aujourdhui.Month)
                Return CType(Math.Sign(ecart), SituationTemporelle)
            End Get
        End Property

        ''' <summary>Jours du lundi au vendredi, moins les jours fériés nationaux qui tombent sur ces jours.</summary>
        Public ReadOnly Property NombreJoursOuvres As Integer
            Get
                Dim nombre As Integer = 0
                Dim jour As Date = PremierJour
                While jour <= DernierJour
                    If jour.DayOfWeek <> DayOfWeek.Saturday AndAlso jour.DayOfWeek <> DayOfWeek.Sunday AndAlso Not EstFerie(jour) Then
                        nombre += 1
                    End If
                    jour = jour.AddDays(1)
                End While
                Return nombre
            End Get
        End Property

        ''' <summary>
        ''' Jours fériés nationaux français : 1er janvier, 1er mai, 8 mai, 14 juillet, 15 août, 1er et 11 novembre,
        ''' 25 décembre, lundi de Pâques, Ascension et lundi de Pentecôte.
        ''' </summary>
        Private Shared Function EstFerie(jour As Date) As Boolean
            Select Case (jour.Month * 100) + jour.Day
                Case 101, 501, 508, 714, 815, 1101, 1111, 1225
                    Return True
            End Select
            Dim paques As Date = DimanchePaques(jour.Year)
            Return jour = paques.AddDays(1) OrElse jour = paques.AddDays(39) OrElse jour = paques.AddDays(50)
        End Function

        ''' <summary>Dimanche de Pâques du calendrier grégorien (algorithme de Meeus/Jones/Butcher).</summary>
        Private Shared Function DimanchePaques(annee As Integer) As Date
            Dim a As Integer = annee Mod 19
            Dim b As Integer = annee \ 100
            Dim c As Integer = annee Mod 100
            Dim d As Integer = b \ 4
            Dim e As Integer = b Mod 4
            Dim f As Integer = (b + 8) \ 25
            Dim g As Integer = (b - f + 1) \ 3
            Dim h As Integer = (19 * a + b - d - g + 15) Mod 30
            Dim i As Integer = c \ 4
            Dim k As Integer = c Mod 4
            Dim l As Integer = (32 + 2 * e + 2 * i - h - k) Mod 7
            Dim m As Integer = (a + 11 * h + 22 * l) \ 451
            Dim mois As Integer = (h + l - 7 * m + 114) \ 31
            Dim jour As Integer = ((h + l - 7 * m + 114) Mod 31) + 1
            Return New Date(annee, mois, jour)
        End Function

        ''' <summary>Année et mois sur six chiffres, "yyyyMM" (202403 pour mars 2024).</summary>
        Public Overrides Function ToString() As String
            Return PremierJour.ToString("yyyyMM", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
