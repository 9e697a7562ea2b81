' Static entry points that forward to the EffectifLot and EffectifLotCollection factories: the New
' overloads build an empty lot or one from compositions, and LoadRef loads the reference
' collection.
Namespace Elevage.Objets.References
Partial Public NotInheritable Class EffectifLotService

#Region "Shared constructors"
    Public Shared Function [New]() As EffectifLot
        Return EffectifLot.NewInstance()
    End Function

    Public Shared Function [New](ParamArray compositions As CompositionEffectifLot()) As EffectifLot
        Return EffectifLot.NewInstance(compositions)
    End Function

    Public Shared Function [New](queryResult As IEnumerable(Of CompositionEffectifLot)) As EffectifLot
        Return EffectifLot.NewInstance(queryResult)
    End Function
#End Region

#Region "Shared public members"
    Public Shared Function LoadRef() As EffectifLotCollection
        Return EffectifLotCollection.Load()
    End Function
#End Region

End Class
End Namespace
