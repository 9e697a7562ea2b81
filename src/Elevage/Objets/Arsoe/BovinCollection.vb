Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    Partial Public Class Bovin

        Friend Shared Function FromRow(dRow As DataRow) As Bovin
            Return New Bovin(dRow)
        End Function

    End Class

    ''' <summary>Bovins.</summary>
    Public NotInheritable Class BovinCollection
        Inherits List(Of Bovin)

        ''' <summary>Les veaux nés dans l'année et suivis en CPB dans le cheptel.</summary>
        Public Shared Function LoadVeauxCBP(numero As IdentifiantCheptel, annee As Annee) As BovinCollection
            Dim coll As New BovinCollection
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOVIN_VeauxCpb",
                    New SqlParameter("@CpCheptel", numero.CodePays),
                    New SqlParameter("@NumCheptel", numero.Numero),
                    New SqlParameter("@CdAnnee", annee.AnneeNumber)).Rows
                coll.Add(Bovin.FromRow(dRow))
            Next
            Return coll
        End Function

    End Class

End Namespace
