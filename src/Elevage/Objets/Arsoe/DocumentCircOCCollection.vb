Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Document de circulation ovin/caprin d'un cheptel.</summary>
    Public NotInheritable Class DocumentCircOC

        Friend Sub New(dRow As DataRow)
            ' The date comes through DateOnlyHelper.FromDB, and the type code is kept as stored in
            ' CdTypeDocument.
            DateDocument = DateOnlyHelper.FromDB(dRow, "DtDocument")
            TypeDocument = dRow("CdTypeDocument").ToString()
        End Sub

        Public ReadOnly Property DateDocument As DateOnly
        Public ReadOnly Property TypeDocument As String

    End Class

    ''' <summary>Documents de circulation ovins/caprins.</summary>
    Public NotInheritable Class DocumentCircOCCollection
        Inherits List(Of DocumentCircOC)

        Public Shared Function NewInstance() As DocumentCircOCCollection
            Return New DocumentCircOCCollection
        End Function

        ''' <summary>Les documents d'un type émis pour le cheptel entre deux dates.</summary>
        Public Shared Function Load(chept As Cheptel, debut As DateOnly, fin As DateOnly, typeDocument As String) As DocumentCircOCCollection
            Dim coll As DocumentCircOCCollection = NewInstance()
            ' Adds @DtDebut, @DtFin and @CdTypeDocument after the herd's two parameters, so the
            ' procedure alone decides whether the bounds are inclusive. Each row becomes one
            ' document, kept in the order returned, and no rows give an empty collection.
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_DOC_CIRC_OC_Periode",
                    chept.ParametresCheptel().Concat({New SqlParameter("@DtDebut", debut), New SqlParameter("@DtFin", fin), New SqlParameter("@CdTypeDocument", typeDocument)}).ToArray()).Rows
                coll.Add(New DocumentCircOC(dRow))
            Next
            Return coll
        End Function

    End Class

End Namespace
