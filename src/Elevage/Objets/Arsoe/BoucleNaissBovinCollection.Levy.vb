Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    Partial Public Class BoucleNaissBovinCollection

        ''' <summary>Boucles N98 (conventionnelles) du cheptel commandées entre deux dates.</summary>
        Public Shared Function Load(chept As Cheptel, debut As DateOnly, fin As DateOnly) As BoucleNaissBovinCollection
            Dim coll As New BoucleNaissBovinCollection()
            coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOUC_BOVIN_N98_Periode",
                chept.ParametresCheptel().Concat({New SqlParameter("@DtDebut", debut), New SqlParameter("@DtFin", fin)}).ToArray()))
            Return coll
        End Function

    End Class

End Namespace
