Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Identifier of a herd: country code ("FR") and the 8-character herd number, whose first two
    ''' characters are the department. Two identifiers are equal when country and number are.
    ''' </summary>
    <Serializable()>
    Public Class IdentifiantCheptel
        Inherits IdentifiantTiers

        Private ReadOnly _CodePays As String

        Public Sub New(codePays As String, numero As String)
            MyBase.New(numero, TypeTiersEnum.Eleveur)
            _CodePays = codePays
        End Sub

        ''' <summary>
        ''' The herd of a tiers identifier, keeping its kind; the country of a herd identifier, else "FR".
        ''' Nothing gives an identifier with no number (not valid).
        ''' </summary>
        Public Sub New(id As IdentifiantTiers)
            MyBase.New(If(id Is Nothing, Nothing, id.Numero), If(id Is Nothing, TypeTiersEnum.Eleveur, id.TypeTiers))
            Dim idCheptel As IdentifiantCheptel = TryCast(id, IdentifiantCheptel)
            _CodePays = If(idCheptel Is Nothing, "FR", idCheptel.CodePays)
        End Sub

        Public ReadOnly Property CodePays As String
            Get
                Return _CodePays
            End Get
        End Property

        ''' <summary>A 2-character country and an 8-character number.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _CodePays IsNot Nothing AndAlso _CodePays.Length = 2 AndAlso Numero IsNot Nothing AndAlso Numero.Length = 8
            End Get
        End Property

        ''' <summary>"FR 67 123 456".</summary>
        Public Overrides ReadOnly Property IdentifiantTiersFormatted As String
            Get
                If Not IsValid Then Return (_CodePays & " " & Numero).Trim()
                Return "{0} {1} {2} {3}".ToFormatInvariant(_CodePays, Numero.Substring(0, 2), Numero.Substring(2, 3), Numero.Substring(5, 3))
            End Get
        End Property

        ''' <summary>The department of the herd: the first two characters of its number.</summary>
        Public Function ToDepartement() As Departement
            Dim dept As Integer
            If Numero Is Nothing OrElse Numero.Length < 2 OrElse Not Integer.TryParse(Numero.Substring(0, 2), dept) Then Return Departement.NonDefini
            Return CType(dept, Departement)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As IdentifiantCheptel = TryCast(obj, IdentifiantCheptel)
            Return other IsNot Nothing AndAlso other._CodePays = _CodePays AndAlso other.Numero = Numero
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (If(_CodePays, String.Empty) & If(Numero, String.Empty)).GetHashCode()
        End Function

        ''' <summary>
        ''' Établissement de services (marché, centre de rassemblement, négociant) et non élevage :
        ''' son numéro d'ordre dans la commune va de 900 à 999.
        ''' </summary>
        Public ReadOnly Property IsCheptelServiceElevage As Boolean
            Get
                Return IsValid AndAlso Numero(5) = "9"c
            End Get
        End Property

        ''' <summary>Number of the holder of the herd: the herd's number.</summary>
        Public ReadOnly Property NumeroDetenteur As String
            Get
                Return Me.Numero
            End Get
        End Property

    End Class

End Namespace
