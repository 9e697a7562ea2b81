Namespace Elevage.Objets.Arsoe

    Partial Public Class IdentifiantCheptel

        ''' <summary>
        ''' Établissement de services (marché, centre de rassemblement, négociant) et non élevage :
        ''' son numéro d'ordre dans la commune va de 900 à 999.
        ''' </summary>
        Public ReadOnly Property IsCheptelServiceElevage As Boolean
            Get
                Return IsValid AndAlso Numero(5) = "9"c
            End Get
        End Property

    End Class

End Namespace
