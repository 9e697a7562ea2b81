Imports GallaTor.Data

Namespace Elevage.Objets.Arsoe

    Partial Public Class BilanBoucleBovinCollection

        ''' <summary>Boucles conventionnelles posées de debut à fin, par cheptel et type.</summary>
        Public Shared Function LoadBilanConv(debut As DateOnly, fin As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucleBovinCollection
            Return LoadBilan("ede.sp_getcol_BILAN_BOUCLE_BOVIN_Conv", debut, fin, handler)
        End Function

    End Class

End Namespace
