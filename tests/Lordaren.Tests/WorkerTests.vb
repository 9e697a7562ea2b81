Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient

Public Class WorkerTests

    <Fact>
    Public Sub FillParameter_EnvoieNullPourRienChaineVideEtDateMin()
        Assert.Equal(DBNull.Value, SqlServerWorker.FillParameter(Nothing))
        Assert.Equal(DBNull.Value, SqlServerWorker.FillParameter(""))
        Assert.Equal(DBNull.Value, SqlServerWorker.FillParameter(Date.MinValue))
        Assert.Equal(DBNull.Value, SqlServerWorker.FillParameter(DateOnly.MinValue))
        Assert.Equal(5, SqlServerWorker.FillParameter(5))
    End Sub

    <Fact>
    Public Sub ProcedureDUneAutreBase_RecoitSesParametresEtRendUnInt32()
        Dim org As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 4)
        Db.Exec("INSERT INTO dbo.ORGANISME VALUES (@p0, 'Test', 1)", org)
        Dim worker = NewEdeDataWorker.NewInstance()
        Dim row As DataRow = worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_ORGANISME ", New SqlParameter("@CdOrganisme", org))
        Assert.Equal("Test", CStr(row("LibOrganisme")))
        Assert.Null(worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_ORGANISME;", New SqlParameter("@CdOrganisme", "XXXXX")))
        Assert.IsType(Of Integer)(worker.ExecuteScalar(CommandType.Text, "SELECT COUNT(*) FROM dbo.ORGANISME"))
    End Sub

    <Fact>
    Public Sub GetDataTable_SignaleDebutLigneEtFinUneFoisChacun()
        Dim worker = NewEdeDataWorker.NewInstance()
        Dim events As New List(Of DataProcessingEventType)
        Dim handler As EventHandler(Of DataProcessingEventArgs) = Sub(s, e) events.Add(e.EventType)
        AddHandler worker.DataProcessing, handler
        Dim dt As DataTable = worker.GetDataTable(handler, CommandType.Text, "SELECT 1 AS A UNION SELECT 2")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({DataProcessingEventType.BeginLoad, DataProcessingEventType.LoadingData, DataProcessingEventType.LoadingData, DataProcessingEventType.EndLoad}, events)
    End Sub

End Class
