' Stand-in for the GallaTor framework (GallaTor.Data.SqlServer), outside code that no registry
' serves: only the members that src/ calls. SQL Server is not available here: the worker runs the
' given commands on MariaDB through MySqlConnector, converting each SqlParameter.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports MySqlConnector

Namespace GallaTor.Data.SqlServer

    ''' <summary>
    ''' Runs stored procedures and SQL text. A procedure "schema.name" is the procedure of that
    ''' database; each parameter @X is passed as the procedure's parameter p_X.
    ''' </summary>
    Public Class SqlServerWorker
        Inherits DBWorker

        ''' <summary>Prefix of the procedures' own parameter names.</summary>
        Public Const ProcedureParameterPrefix As String = "p_"

        <ThreadStatic()> Private Shared _Transactions As Dictionary(Of String, MySqlTransaction)

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property ConnectionString As String

        ''' <summary>
        ''' Value to send for a parameter: Nothing, an empty string and the minimal date become NULL.
        ''' </summary>
        Public Shared Function FillParameter(value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is String AndAlso CStr(value).Length = 0 Then Return DBNull.Value
            If TypeOf value Is Date AndAlso CDate(value) = Date.MinValue Then Return DBNull.Value
            If TypeOf value Is DateOnly AndAlso CType(value, DateOnly) = DateOnly.MinValue Then Return DBNull.Value
            Return value
        End Function

#Region "Transactions"

        Private Shared ReadOnly Property Transactions As Dictionary(Of String, MySqlTransaction)
            Get
                If _Transactions Is Nothing Then _Transactions = New Dictionary(Of String, MySqlTransaction)
                Return _Transactions
            End Get
        End Property

        Public Overrides Sub BeginTransaction()
            If Transactions.ContainsKey(ConnectionString) Then Throw New InvalidOperationException("Une transaction est déjà ouverte.")
            Dim cn As New MySqlConnection(ConnectionString)
            cn.Open()
            Transactions(ConnectionString) = cn.BeginTransaction()
        End Sub

        Public Overrides Sub CommitTransaction()
            EndTransaction(True)
        End Sub

        Public Overrides Sub RollbackTransaction()
            EndTransaction(False)
        End Sub

        Private Sub EndTransaction(commit As Boolean)
            Dim tr As MySqlTransaction = Nothing
            If Not Transactions.TryGetValue(ConnectionString, tr) Then Return
            Transactions.Remove(ConnectionString)
            Dim cn As MySqlConnection = tr.Connection
            If commit Then tr.Commit() Else tr.Rollback()
            cn.Dispose()
        End Sub

#End Region

#Region "Commandes"

        ''' <summary>Runs the command on the open transaction, or on a connection of its own.</summary>
        Private Function Run(Of T)(cmdType As CommandType, cmdText As String, parameters As IEnumerable(Of DbParameter), action As Func(Of MySqlCommand, T)) As T
            Dim tr As MySqlTransaction = Nothing
            Dim inTransaction As Boolean = Transactions.TryGetValue(ConnectionString, tr)
            Dim cn As MySqlConnection = If(inTransaction, tr.Connection, New MySqlConnection(ConnectionString))
            Try
                If Not inTransaction Then cn.Open()
                Using cmd As New MySqlCommand(ToCommandText(cmdType, cmdText), cn, tr)
                    cmd.CommandType = cmdType
                    If parameters IsNot Nothing Then
                        For Each p As DbParameter In parameters
                            cmd.Parameters.Add(ToMySqlParameter(cmdType, p))
                        Next
                    End If
                    Return action(cmd)
                End Using
            Finally
                If Not inTransaction Then cn.Dispose()
            End Try
        End Function

        ''' <summary>SQL Server ignores a trailing space or ';' after a procedure's name.</summary>
        Private Shared Function ToCommandText(cmdType As CommandType, cmdText As String) As String
            If cmdType = CommandType.StoredProcedure Then Return cmdText.Trim().TrimEnd(";"c).Trim()
            Return cmdText
        End Function

        Private Shared Function ToMySqlParameter(cmdType As CommandType, p As DbParameter) As MySqlParameter
            Dim name As String = p.ParameterName.TrimStart("@"c)
            Dim value As Object = If(p.Value, DBNull.Value)
            If TypeOf value Is String AndAlso p.Size > 0 AndAlso CStr(value).Length > p.Size Then
                value = CStr(value).Substring(0, p.Size)
            ElseIf TypeOf value Is DateOnly Then
                value = CType(value, DateOnly).ToDateTime(TimeOnly.MinValue)
            ElseIf value IsNot Nothing AndAlso value.GetType().IsEnum Then
                value = Convert.ToInt64(value)
            End If
            If cmdType = CommandType.StoredProcedure Then
                name = ProcedureParameterPrefix & name
            Else
                name = "@" & name
            End If
            Return New MySqlParameter(name, value)
        End Function

        ''' <summary>SQL Server's int is read as Int32: a whole number of MariaDB that fits is given as Int32.</summary>
        Private Shared Function ToSqlServerValue(value As Object) As Object
            If TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue Then Return CInt(value)
            If TypeOf value Is ULong AndAlso CULng(value) <= Integer.MaxValue Then Return CInt(value)
            Return value
        End Function

        Private Shared Function ToSqlServerTable(dt As DataTable) As DataTable
            Dim wide As List(Of DataColumn) = dt.Columns.Cast(Of DataColumn)().Where(Function(c) c.DataType Is GetType(Long) OrElse c.DataType Is GetType(ULong)).ToList()
            If wide.Count = 0 Then Return dt
            Dim result As DataTable = dt.Clone()
            For Each c As DataColumn In wide
                If dt.AsEnumerable().All(Function(r) r.IsNull(c.Ordinal) OrElse TypeOf ToSqlServerValue(r(c.Ordinal)) Is Integer) Then
                    result.Columns(c.Ordinal).DataType = GetType(Integer)
                End If
            Next
            For Each r As DataRow In dt.Rows
                result.Rows.Add(r.ItemArray)
            Next
            result.AcceptChanges()
            Return result
        End Function

        Private Sub Report(cmdText As String, ex As Exception)
            Console.Error.WriteLine("SqlServerWorker: {0}: {1}", cmdText, ex.Message)
        End Sub

        ''' <summary>Rows of the command, or Nothing when it fails.</summary>
        Public Function GetDataTable(handler As EventHandler(Of DataProcessingEventArgs), cmdType As CommandType, cmdText As String, ParamArray parameters As SqlParameter()) As DataTable
            Try
                Return Run(cmdType, cmdText, parameters, Function(cmd)
                                                             Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                                 Return ToSqlServerTable(LoadTable(reader, handler))
                                                             End Using
                                                         End Function)
            Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is InvalidOperationException
                Report(cmdText, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>First row of the command, or Nothing when there is none.</summary>
        Public Function GetDataRow(cmdType As CommandType, cmdText As String, ParamArray parameters As SqlParameter()) As DataRow
            Dim dt As DataTable = GetDataTable(Nothing, cmdType, cmdText, parameters)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        Public Function ExecuteScalar(cmdType As CommandType, cmdText As String, ParamArray parameters As SqlParameter()) As Object
            Return ToSqlServerValue(Run(cmdType, cmdText, parameters, Function(cmd) cmd.ExecuteScalar()))
        End Function

        Public Overrides Function ExecuteNonQuery(cmdType As CommandType, cmdText As String, ParamArray parameters As DbParameter()) As QueryResult
            Dim result As New QueryResult()
            Try
                Run(cmdType, cmdText, parameters, Function(cmd)
                                                      Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                          Do
                                                              If reader.Read() AndAlso result.ReturnValue Is Nothing AndAlso reader.FieldCount > 0 Then
                                                                  result.ReturnValue = ToSqlServerValue(reader.GetValue(0))
                                                              End If
                                                          Loop While reader.NextResult()
                                                          result.RowsAffected = reader.RecordsAffected
                                                      End Using
                                                      Return True
                                                  End Function)
                result.Success = True
            Catch ex As DbException
                Report(cmdText, ex)
            End Try
            Return result
        End Function

#End Region

    End Class

End Namespace
