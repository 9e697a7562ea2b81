Namespace Elevage.Objets.Arsoe

    Partial Public Class IdentifiantBovin
        Implements IComparable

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
