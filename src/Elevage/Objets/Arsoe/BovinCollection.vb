Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Bovins.</summary>
    Public NotInheritable Class BovinCollection
        Inherits List(Of Bovin)

        ''' <summary>Les veaux nés dans l'année et suivis en CPB dans le cheptel.</summary>
        Public Shared Function LoadVeauxCBP(numero As IdentifiantCheptel, annee As Annee) As BovinCollection
            ' The collection is created here and returned even when no calf row comes back.
            ' Callers then get an empty list, not Nothing.
            Dim coll As New BovinCollection
            ' The herd parameters are followed by @CdAnnee, the year as a number.
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOVIN_VeauxCpb",
                    Cheptel.ParametresCheptel(numero).Append(New SqlParameter("@CdAnnee", annee.AnneeNumber)).ToArray()).Rows
                ' One Bovin per row, in the order the procedure returns them.
                coll.Add(New Bovin(dRow))
            Next
            Return coll
        End Function

    End Class

End Namespace
