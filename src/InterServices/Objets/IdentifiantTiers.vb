Imports Lordaren.Core.Entities

Namespace InterServices.Objets

    ''' <summary>
    ''' Identifier of a third party: its number and its kind. Two identifiers are equal when their
    ''' runtime type, number and kind are.
    ''' </summary>
    <Serializable()>
    Public Class IdentifiantTiers

        ''' <summary>
        ''' Set only by the constructor, so equality and hash code stay fixed while an instance is a
        ''' dictionary key. Numero may be Nothing, which the members below treat as an empty string.
        ''' </summary>
        Private ReadOnly _Numero As String
        Private ReadOnly _TypeTiers As TypeTiersEnum

        Public Sub New(numero As String, typeTiers As TypeTiersEnum)
            _Numero = numero
            _TypeTiers = typeTiers
        End Sub

        Public ReadOnly Property Numero As String
            Get
                Return _Numero
            End Get
        End Property

        Public ReadOnly Property TypeTiers As TypeTiersEnum
            Get
                Return _TypeTiers
            End Get
        End Property

        ''' <summary>The number as printed.</summary>
        Public Overridable ReadOnly Property IdentifiantTiersFormatted As String
            Get
                Return If(_Numero, String.Empty)
            End Get
        End Property

        ''' <summary>The number alone.</summary>
        Public Overrides Function ToString() As String
            Return If(_Numero, String.Empty)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As IdentifiantTiers = TryCast(obj, IdentifiantTiers)
            ' The exact type test keeps Equals symmetric between a base and a derived identifier.
            ' VB string = treats Nothing and "" as equal, which matches GetHashCode.
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other._Numero = _Numero AndAlso other._TypeTiers = _TypeTiers
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Only the number is hashed, so identifiers that differ only by kind share a hash but
            ' still compare unequal.
            Return If(_Numero, String.Empty).GetHashCode()
        End Function

    End Class

End Namespace
