' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.References

    ''' <summary>
    ''' Période de dates, du premier au dernier jour inclus (heures ignorées). Base de Annee, Mois et Semaine,
    ''' qui se reconstruisent toutes à partir de ces deux dates.
    ''' </summary>
    <Serializable()>
    Public Class Periode
        Implements ISerializable, IComparable, IComparable(Of Periode)

        Private ReadOnly _PremierJour As Date
        Private ReadOnly _DernierJour As Date

        Public Sub New(premierJour As Date, dernierJour As Date)
            If dernierJour.Date < premierJour.Date Then
                Throw New ArgumentException("Le dernier jour de la période précède le premier jour.", NameOf(dernierJour))
            End If
            _PremierJour = premierJour.Date
            _DernierJour = dernierJour.Date
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info)
            _PremierJour = info.GetDateTime("PremierJour")
            _DernierJour = info.GetDateTime("DernierJour")
        End Sub

        <Security.SecurityCritical()>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info)
            info.AddValue("PremierJour", _PremierJour)
            info.AddValue("DernierJour", _DernierJour)
        End Sub

        Public ReadOnly Property PremierJour As Date
            Get
                Return _PremierJour
            End Get
        End Property

        Public ReadOnly Property DernierJour As Date
            Get
                Return _DernierJour
            End Get
        End Property

        ''' <summary>Ordre chronologique : premier jour, puis dernier jour. Nothing est placé avant tout.</summary>
        Public Function CompareTo(other As Periode) As Integer Implements IComparable(Of Periode).CompareTo
            If other Is Nothing Then Return 1
            Dim result As Integer = _PremierJour.CompareTo(other._PremierJour)
            If result = 0 Then result = _DernierJour.CompareTo(other._DernierJour)
            Return result
        End Function

        Private Function CompareToObject(obj As Object) As Integer Implements IComparable.CompareTo
            If obj Is Nothing Then Return 1
            Dim other As Periode = TryCast(obj, Periode)
            If other Is Nothing Then Throw New ArgumentException("L'objet comparé n'est pas une période.", NameOf(obj))
            Return CompareTo(other)
        End Function

        ''' <summary>Deux périodes sont égales si elles sont du même type et ont les mêmes dates.</summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Periode = TryCast(obj, Periode)
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso
                other._PremierJour = _PremierJour AndAlso other._DernierJour = _DernierJour
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_PremierJour, _DernierJour)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "du {0:dd/MM/yyyy} au {1:dd/MM/yyyy}", _PremierJour, _DernierJour)
        End Function

    End Class

End Namespace
