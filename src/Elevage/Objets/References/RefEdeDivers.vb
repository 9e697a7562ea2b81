Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.References

    ''' <summary>A miscellaneous reference entry (ref.EDE_DIVERS): a value and its label under a category code.</summary>
    <Serializable()>
    Public Class RefEdeDivers
        Inherits BaseRefDivers

        Friend Sub New(dRow As DataRow)
            MyBase.New(dRow("ValRef").ToString(), dRow("LibRef").ToString())
        End Sub

    End Class

    ''' <summary>The entries of one category code.</summary>
    <Serializable()>
    Public Class RefEdeDiversCollection
        Inherits List(Of RefEdeDivers)

        ''' <summary>The entries of the code, in value order; empty for an unknown code.</summary>
        Public Shared Function Load(code As String) As RefEdeDiversCollection
            Dim dtbl As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ref.sp_getcol_EDE_DIVERS_CdRef",
                                                                                New SqlParameter("@CdRef", code))
            Dim coll As New RefEdeDiversCollection()
            If dtbl IsNot Nothing Then
                For Each dRow As DataRow In dtbl.Rows
                    coll.Add(New RefEdeDivers(dRow))
                Next
            End If
            Return coll
        End Function

    End Class

End Namespace
