Imports Lordaren.Octagri.Objets

Namespace Elevage.Objets.Arsoe

    Partial Public Class Cheptel

        ''' <summary>The Octagri enterprise linked to the herd; Nothing when it has none.</summary>
        Public ReadOnly Property EntrepriseOctagri As EntrepriseOctagri
            Get
                Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL_ENT_OCTAGRI", ParametresCheptel())
                Return If(dRow Is Nothing, Nothing, New EntrepriseOctagri(dRow("CodeOctagri").ToString(), dRow("ExternalTableId").ToString()))
            End Get
        End Property

    End Class

End Namespace
