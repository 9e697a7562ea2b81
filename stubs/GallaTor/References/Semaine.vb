' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.References

    ''' <summary>Semaine ISO 8601, du lundi au dimanche. ToString et NotationISO donnent "yyyy-Www".</summary>
    <Serializable()>
    Public NotInheritable Class Semaine
        Inherits Periode

        ''' <summary>Depuis la notation ISO "yyyy-Www" ("2024-W05" ; "2024W05" est aussi admis).</summary>
        Public Sub New(notationISO As String)
            Me.New(Lundi(notationISO))
        End Sub

        Private Sub New(lundi As Date)
            MyBase.New(lundi, lundi.AddDays(6))
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Shared Function Lundi(notationISO As String) As Date
            ArgumentNullException.ThrowIfNull(notationISO)
            Dim texte As String = notationISO.Trim().ToUpperInvariant().Replace("-W", "W")
            Dim parties As String() = texte.Split("W"c)
            Dim annee, semaine As Integer
            If parties.Length <> 2 OrElse parties(0).Length <> 4 OrElse parties(1).Length <> 2 OrElse
               Not Integer.TryParse(parties(0), NumberStyles.None, CultureInfo.InvariantCulture, annee) OrElse
               Not Integer.TryParse(parties(1), NumberStyles.None, CultureInfo.InvariantCulture, semaine) OrElse
               annee < 1 OrElse semaine < 1 OrElse semaine > ISOWeek.GetWeeksInYear(annee) Then
                Throw New FormatException("Semaine ISO invalide : '" & notationISO & "' (format attendu yyyy-Www).")
            End If
            Return ISOWeek.ToDateTime(annee, semaine, DayOfWeek.Monday)
        End Function

        ''' <summary>Année ISO de la semaine (peut différer de l'année civile du lundi ou du dimanche).</summary>
        Public ReadOnly Property NumeroAnnee As Integer
            Get
                Return ISOWeek.GetYear(PremierJour)
            End Get
        End Property

        Public ReadOnly Property NumeroSemaine As Integer
            Get
                Return ISOWeek.GetWeekOfYear(PremierJour)
            End Get
        End Property

        Public ReadOnly Property NotationISO As String
            Get
                Return String.Format(CultureInfo.InvariantCulture, "{0:0000}-W{1:00}", NumeroAnnee, NumeroSemaine)
            End Get
        End Property

        ''' <summary>
        ''' Vrai si l'un des sept jours de la semaine, décalés de decalage jours (du lundi + decalage au
        ''' dimanche + decalage), tombe le jour du mois jour (1 à 31).
        ''' </summary>
        Public Function ContainsDay(jour As Integer, decalage As Integer) As Boolean
            Return ChercherJour(jour, decalage).HasValue
        End Function

        ''' <summary>
        ''' La date, parmi les sept jours de la semaine décalés de decalage jours, dont le jour du mois est jour.
        ''' Lève ArgumentOutOfRangeException si ContainsDay est faux.
        ''' </summary>
        Public Function GetDay(jour As Integer, decalage As Integer) As Date
            Dim trouve As Date? = ChercherJour(jour, decalage)
            If Not trouve.HasValue Then
                Throw New ArgumentOutOfRangeException(NameOf(jour), jour, "Le jour " & jour & " n'appartient pas à la semaine " & NotationISO & " (décalage " & decalage & ").")
            End If
            Return trouve.Value
        End Function

        Private Function ChercherJour(jour As Integer, decalage As Integer) As Date?
            Dim debut As Date = PremierJour.AddDays(decalage)
            For i As Integer = 0 To 6
                If debut.AddDays(i).Day = jour Then Return debut.AddDays(i)
            Next
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return NotationISO
        End Function

    End Class

End Namespace
