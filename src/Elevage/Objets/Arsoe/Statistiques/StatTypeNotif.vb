Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe.Statistiques

    ''' <summary>Mouvements de bovins d'un cheptel sur une année par mode de notification.</summary>
    Public NotInheritable Class StatTypeNotif

        Private Sub New(dRow As DataRow)
            NombreElectronique = CInt(dRow("NbElectronique"))
            NombreIgnore = CInt(dRow("NbIgnore"))
            NombrePapier = CInt(dRow("NbPapier"))
        End Sub

        Public ReadOnly Property NombreElectronique As Integer
        Public ReadOnly Property NombreIgnore As Integer
        Public ReadOnly Property NombrePapier As Integer

        ''' <summary>Les statistiques du cheptel pour l'année ; Nothing s'il n'en a pas.</summary>
        Public Shared Function Load(chept As Cheptel, annee As Annee) As StatTypeNotif
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_STAT_TYPE_NOTIF",
                chept.ParametresCheptel().Append(New SqlParameter("@CdAnnee", annee.AnneeNumber)).ToArray())
            Return If(dRow Is Nothing, Nothing, New StatTypeNotif(dRow))
        End Function

    End Class

End Namespace
