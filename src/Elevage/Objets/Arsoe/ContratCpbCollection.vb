Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Contrat de contrôle des performances bouchères (CPB) d'un cheptel.</summary>
    Public NotInheritable Class ContratCpb

        ''' <summary>
        ''' Both dates are read through DateOnlyHelper.FromDB from the DtDebut and DtFin columns.
        ''' </summary>
        Friend Sub New(dRow As DataRow)
            DateDebut = DateOnlyHelper.FromDB(dRow, "DtDebut")
            DateFin = DateOnlyHelper.FromDB(dRow, "DtFin")
        End Sub

        Public ReadOnly Property DateDebut As DateOnly
        Public ReadOnly Property DateFin As DateOnly

    End Class

    ''' <summary>Contrats CPB d'un cheptel.</summary>
    Public NotInheritable Class ContratCpbCollection
        Inherits List(Of ContratCpb)

        ''' <summary>Les contrats du cheptel actifs ce jour.</summary>
        Public Shared Function LoadActif(chept As Cheptel) As ContratCpbCollection
            Dim coll As New ContratCpbCollection
            ' Sends the herd's @CpCheptel and @NumCheptel plus @DtRech set to today's date, so the
            ' procedure decides which contracts are active on that day. Each returned row becomes
            ' one contract, kept in the order returned, and no row gives an empty collection.
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_CONTRAT_CPB_Actif",
                    chept.ParametresCheptel().Append(New SqlParameter("@DtRech", Date.Today)).ToArray()).Rows
                coll.Add(New ContratCpb(dRow))
            Next
            Return coll
        End Function

    End Class

End Namespace
