' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization

Namespace GallaTor.TimeDateHelpers

    ''' <summary>Aides pour les dates sans heure (DateOnly).</summary>
    Public NotInheritable Class DateOnlyHelper

        Private Sub New()
        End Sub

        ''' <summary>La date du jour.</summary>
        Public Shared ReadOnly Property Now As DateOnly
            Get
                Return DateOnly.FromDateTime(DateTime.Now)
            End Get
        End Property

        ''' <summary>
        ''' La date de la colonne column de la ligne ; DateOnly.MinValue si la valeur est DBNull (date non renseignée).
        ''' Accepte DateOnly, DateTime, DateTimeOffset, un texte de date ou toute valeur convertible en DateTime.
        ''' </summary>
        Public Shared Function FromDB(row As DataRow, column As String) As DateOnly
            ArgumentNullException.ThrowIfNull(row)
            Dim value As Object = row(column)
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DateOnly.MinValue
            If TypeOf value Is DateOnly Then Return DirectCast(value, DateOnly)
            If TypeOf value Is DateTime Then Return DateOnly.FromDateTime(DirectCast(value, DateTime))
            If TypeOf value Is DateTimeOffset Then Return DateOnly.FromDateTime(DirectCast(value, DateTimeOffset).DateTime)
            If TypeOf value Is String Then Return DateOnly.FromDateTime(DateTime.Parse(DirectCast(value, String), CultureInfo.InvariantCulture))
            Return DateOnly.FromDateTime(Convert.ToDateTime(value, CultureInfo.InvariantCulture))
        End Function

    End Class

End Namespace
