Namespace Elevage.Objets.References

    ''' <summary>
    ''' Herd lots of reference, each with the headcount of its categories.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EffectifLotCollection
        Inherits List(Of EffectifLot)

        ''' <summary>
        ''' Every lot of ref.EFF_LOT, categories taken from the shared category cache; Nothing if the
        ''' read fails.
        ''' </summary>
        Public Shared Function Load() As EffectifLotCollection
            Dim dt As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ref.sp_getcol_EFF_LOT")
            If dt Is Nothing Then Return Nothing
            Dim col As New EffectifLotCollection()
            For Each rows As IGrouping(Of Integer, DataRow) In dt.AsEnumerable().GroupBy(Function(r) CInt(r("IdLot")))
                Dim lot As EffectifLot = EffectifLot.NewInstance(rows.Select(Function(r) New CompositionEffectifLot(CategorieEffectif.GetCategorieEffectif(CInt(r("IDCategorie"))), CInt(r("Effectif")))))
                lot.IdLot = rows.Key
                col.Add(lot)
            Next
            Return col
        End Function

    End Class

End Namespace
