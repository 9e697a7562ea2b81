Namespace Elevage.Objets.References

    ''' <summary>
    ''' Headcount of a herd lot, split into herd-count categories.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EffectifLot
        Inherits List(Of CompositionEffectifLot)

#Region " CONSTRUCTEURS "

        Private Sub New()
        End Sub

        Public Shared Function NewInstance() As EffectifLot
            Return New EffectifLot()
        End Function

        Public Shared Function NewInstance(ParamArray compositions As CompositionEffectifLot()) As EffectifLot
            Return NewInstance(DirectCast(compositions, IEnumerable(Of CompositionEffectifLot)))
        End Function

        Public Shared Function NewInstance(queryResult As IEnumerable(Of CompositionEffectifLot)) As EffectifLot
            Dim lot As New EffectifLot()
            lot.AddRange(queryResult)
            Return lot
        End Function

#End Region

#Region " PROPRIETES "

        ''' <summary>Identifiant du lot (0 pour un lot qui n'est pas lu de la base).</summary>
        Public Property IdLot As Integer

        ''' <summary>Effectif total du lot.</summary>
        Public ReadOnly Property Effectif As Integer
            Get
                Return Me.Sum(Function(c) c.Effectif)
            End Get
        End Property

#End Region

    End Class

End Namespace
