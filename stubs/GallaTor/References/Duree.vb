' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Text

Namespace GallaTor.Objets.References

    ''' <summary>Présentation d'une durée par Duree.GetLibelle.</summary>
    Public Enum FormatDuree
        ''' <summary>En toutes lettres : "1 jour 2 heures 30 minutes", "- 45 minutes", "0 minute".</summary>
        Complet = 0
    End Enum

    ''' <summary>
    ''' Durée signée (les soldes peuvent être négatifs). Les composantes qui débordent sont reportées
    ''' (0 j 0 h 6720 min = 4 j 16 h). Add et Subtract modifient l'instance elle-même.
    ''' </summary>
    <Serializable()>
    Public Class Duree
        Implements ISerializable

        Private _Value As TimeSpan

        Public Sub New(value As TimeSpan)
            _Value = value
        End Sub

        Public Sub New(jours As Integer, heures As Integer, minutes As Integer, secondes As Integer)
            _Value = New TimeSpan(jours, heures, minutes, secondes)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info)
            _Value = New TimeSpan(info.GetInt64("Ticks"))
        End Sub

        <Security.SecurityCritical()>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info)
            info.AddValue("Ticks", _Value.Ticks)
        End Sub

        Public ReadOnly Property Value As TimeSpan
            Get
                Return _Value
            End Get
        End Property

        ''' <summary>Jours entiers ; négatif pour une durée négative, comme Heures et Minutes.</summary>
        Public ReadOnly Property Jours As Integer
            Get
                Return _Value.Days
            End Get
        End Property

        ''' <summary>Heures restantes après les jours (-23 à 23).</summary>
        Public ReadOnly Property Heures As Integer
            Get
                Return _Value.Hours
            End Get
        End Property

        ''' <summary>Minutes restantes après les heures (-59 à 59).</summary>
        Public ReadOnly Property Minutes As Integer
            Get
                Return _Value.Minutes
            End Get
        End Property

        ''' <summary>Durée totale en secondes (négative pour une durée négative).</summary>
        Public ReadOnly Property DureeTotaleSecondes As Double
            Get
                Return _Value.TotalSeconds
            End Get
        End Property

        ''' <summary>Ajoute dur à cette durée (Nothing ne change rien).</summary>
        Public Sub Add(dur As Duree)
            If dur IsNot Nothing Then _Value = _Value.Add(dur._Value)
        End Sub

        ''' <summary>Retranche dur de cette durée (Nothing ne change rien).</summary>
        Public Sub Subtract(dur As Duree)
            If dur IsNot Nothing Then _Value = _Value.Subtract(dur._Value)
        End Sub

        Public Function GetLibelle(format As FormatDuree) As String
            Dim signe As String = If(_Value < TimeSpan.Zero, "-", String.Empty)
            Dim absolu As TimeSpan = _Value.Duration()
            Dim texte As New StringBuilder()
            Ajouter(texte, absolu.Days, "jour")
            Ajouter(texte, absolu.Hours, "heure")
            Ajouter(texte, absolu.Minutes, "minute")
            Ajouter(texte, absolu.Seconds, "seconde")
            If texte.Length = 0 Then Return "0 minute"
            Return If(signe.Length = 0, texte.ToString(), "- " & texte.ToString())
        End Function

        Private Shared Sub Ajouter(texte As StringBuilder, nombre As Integer, unite As String)
            If nombre = 0 Then Return
            If texte.Length > 0 Then texte.Append(" "c)
            texte.Append(nombre.ToString(CultureInfo.InvariantCulture)).Append(" "c).Append(unite)
            If nombre > 1 Then texte.Append("s"c)
        End Sub

        Public Function Copy() As Duree
            Return CType(CopyCore(), Duree)
        End Function

        ''' <summary>Copie indépendante, du même type que l'instance (DureeActiviteCL reste DureeActiviteCL).</summary>
        Protected Overridable Function CopyCore() As Object
            Return MemberwiseClone()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Duree = TryCast(obj, Duree)
            Return other IsNot Nothing AndAlso other._Value = _Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _Value.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return GetLibelle(FormatDuree.Complet)
        End Function

    End Class

End Namespace
