Imports GallaTor.Extensions

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' National identifier of a bovine: country code and number (10 digits for a French animal, the
    ''' first two being the department of birth). Equal when country and number are.
    ''' </summary>
    <Serializable()>
    Public Class IdentifiantBovin
        Implements IComparable

        Private ReadOnly _CodePays As String
        Private ReadOnly _Numero As String

        Public Sub New(codePays As String, numero As String)
            _CodePays = codePays
            _Numero = numero
        End Sub

        Public ReadOnly Property CodePays As String
            Get
                Return _CodePays
            End Get
        End Property

        Public ReadOnly Property Numero As String
            Get
                Return _Numero
            End Get
        End Property

        ''' <summary>A 2-character country and a number of 1 to 12 characters.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _CodePays IsNot Nothing AndAlso _CodePays.Length = 2 AndAlso Not String.IsNullOrEmpty(_Numero) AndAlso _Numero.Length <= 12
            End Get
        End Property

        ''' <summary>"FR 67 1234 5678" for a 10-digit number, else country and number.</summary>
        Public ReadOnly Property IdentifiantBovinFormatted As String
            Get
                If _Numero Is Nothing OrElse _Numero.Length <> 10 Then Return (_CodePays & " " & _Numero).Trim()
                Return "{0} {1} {2} {3}".ToFormatInvariant(_CodePays, _Numero.Substring(0, 2), _Numero.Substring(2, 4), _Numero.Substring(6, 4))
            End Get
        End Property

        ''' <summary>Country and number run together ("FR6712345678").</summary>
        Public Overrides Function ToString() As String
            Return _CodePays & _Numero
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As IdentifiantBovin = TryCast(obj, IdentifiantBovin)
            Return other IsNot Nothing AndAlso other._CodePays = _CodePays AndAlso other._Numero = _Numero
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        ''' <summary>The number as a number (0 when it is not numeric).</summary>
        Public ReadOnly Property NumeroNational As Long
            Get
                Dim n As Long
                Long.TryParse(Me.Numero, n)
                Return n
            End Get
        End Property

        ''' <summary>By country, then by number.</summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim other As IdentifiantBovin = DirectCast(obj, IdentifiantBovin)
            Dim c As Integer = String.CompareOrdinal(Me.CodePays, other.CodePays)
            Return If(c <> 0, c, String.CompareOrdinal(Me.Numero, other.Numero))
        End Function

    End Class

End Namespace
