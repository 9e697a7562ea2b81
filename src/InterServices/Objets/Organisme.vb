Imports Microsoft.Data.SqlClient

Namespace InterServices.Objets

    ''' <summary>
    ''' An organisme (GDS, milk recording, chamber ...) that owns reference data and bills.
    ''' </summary>
    <Serializable()>
    Partial Public Class Organisme

        ''' <summary>
        ''' Reads only the three columns below from the row of dbo.sp_get_ORGANISME. EstEde and
        ''' Comptabilite both derive from IdOrganisme.
        ''' </summary>
        Private Sub New(dRow As DataRow)
            IdOrganisme = dRow.Item("CdOrganisme").ToString
            LibelleLong = dRow.Item("LibOrganisme").ToString
            EstGds = CBool(dRow.Item("EstGds"))
        End Sub

        Public ReadOnly Property IdOrganisme As String
        Public ReadOnly Property LibelleLong As String
        Public ReadOnly Property EstGds As Boolean

        ''' <summary>Nothing for an unknown code.</summary>
        Public Shared Function Load(idOrganisme As String) As Organisme
            ' Each call queries the database. Caching, as done in TypeCotisation.Organisme, is up
            ' to the caller.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_ORGANISME", New SqlParameter("@CdOrganisme", idOrganisme))
            Return If(dRow Is Nothing, Nothing, New Organisme(dRow))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Organisme = TryCast(obj, Organisme)
            ' Equal when the codes match, whatever the other fields hold. VB string = treats
            ' Nothing and an empty code as equal, and GetHashCode mirrors this by hashing Nothing
            ' as an empty string.
            Return other IsNot Nothing AndAlso other.IdOrganisme = IdOrganisme
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(IdOrganisme, "").GetHashCode()
        End Function

    End Class

End Namespace
