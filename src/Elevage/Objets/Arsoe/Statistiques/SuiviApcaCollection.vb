Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe.Statistiques

    ''' <summary>Valeur d'un critère du suivi qualité APCA d'un cheptel pour une période.</summary>
    Public NotInheritable Class SuiviApca

        Friend Sub New(dRow As DataRow)
            NumeroCheptel = New IdentifiantCheptel(dRow("CpCheptel").ToString(), dRow("NumCheptel").ToString())
            Valeur = CDec(dRow("Valeur"))
        End Sub

        Public ReadOnly Property NumeroCheptel As IdentifiantCheptel
        Public ReadOnly Property Valeur As Decimal

    End Class

    ''' <summary>Valeurs du suivi qualité APCA.</summary>
    Public NotInheritable Class SuiviApcaCollection
        Inherits List(Of SuiviApca)

        ''' <summary>Les valeurs d'un critère pour une période "AAAAMM", tous cheptels.</summary>
        Public Shared Function Load(periode As String, critere As String) As SuiviApcaCollection
            Dim coll As New SuiviApcaCollection
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_SUIVI_APCA_PeriodeCritere",
                    New SqlParameter("@Periode", periode), New SqlParameter("@CdCritere", critere)).Rows
                coll.Add(New SuiviApca(dRow))
            Next
            Return coll
        End Function

    End Class

End Namespace
