' Stand-in for the GallaTor framework (GallaTor.Data.Common), outside code that no registry serves:
' only the members that src/ calls. The Jet/ACE OLE DB providers don't exist here: the worker reads
' the sheet named in "SELECT * FROM [Sheet$]" from the .xls/.xlsx file of the connection string
' with NPOI, the first row giving the column names.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel

Namespace GallaTor.Data.Common

    ''' <summary>Reads the sheets of an Excel file.</summary>
    Public Class OleDBWorker
        Inherits DBWorker

        ''' <summary>Connection string "Provider=...;Data Source=file" followed by the extra text.</summary>
        Public Shared Function BuildConnectionString(provider As String, fileName As String, extra As String) As String
            Return "Provider=" & provider & ";Data Source=" & fileName & extra
        End Function

        Public Property ChaineConnexion As String

        ''' <summary>Rows of the sheet that the SELECT names, or Nothing when the file or the sheet can't be read.</summary>
        Public Function GetDataTable(handler As EventHandler(Of DataProcessingEventArgs), cmdType As CommandType, cmdText As String) As DataTable
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = ChaineConnexion}
            Dim sheetName As String = Regex.Match(cmdText, "\[(.*)\$\]").Groups(1).Value
            Try
                Using stream As New FileStream(CStr(builder("Data Source")), FileMode.Open, FileAccess.Read)
                    Dim sheet As ISheet = WorkbookFactory.Create(stream).GetSheet(sheetName)
                    If sheet Is Nothing Then Throw New InvalidOperationException("La feuille '" & sheetName & "' n'existe pas.")
                    Dim dt As New DataTable()
                    Dim header As IRow = sheet.GetRow(sheet.FirstRowNum)
                    For c As Integer = 0 To header.LastCellNum - 1
                        dt.Columns.Add(header.GetCell(c)?.ToString(), GetType(Object))
                    Next
                    For r As Integer = sheet.FirstRowNum + 1 To sheet.LastRowNum
                        Dim values(dt.Columns.Count - 1) As Object
                        For c As Integer = 0 To values.Length - 1
                            values(c) = CellValue(sheet.GetRow(r)?.GetCell(c))
                        Next
                        dt.Rows.Add(values)
                    Next
                    Return LoadTable(dt.CreateDataReader(), handler)
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException
                Console.Error.WriteLine("OleDBWorker: {0}: {1}", cmdText, ex.Message)
                Return Nothing
            End Try
        End Function

        Private Shared Function CellValue(cell As ICell) As Object
            If cell Is Nothing Then Return DBNull.Value
            Dim type As CellType = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
            Select Case type
                Case CellType.Numeric
                    Return cell.NumericCellValue
                Case CellType.Boolean
                    Return cell.BooleanCellValue
                Case CellType.String
                    Return cell.StringCellValue
                Case Else
                    Return DBNull.Value
            End Select
        End Function

        Public Overrides Sub BeginTransaction()
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub CommitTransaction()
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub RollbackTransaction()
            Throw New NotSupportedException()
        End Sub

        Public Overrides Function ExecuteNonQuery(cmdType As CommandType, cmdText As String, ParamArray parameters As DbParameter()) As QueryResult
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
