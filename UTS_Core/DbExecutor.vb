' Wraps one MySQL connection. A caller constructs it with a type and connection string and calls
' Open, then runs statements whose values bind by position to @p0, @p1 and so on, and finally
' calls Dispose to release it. DbCmdHelper builds select text with backquoted names that
' ExecuteDataTable can run.
Namespace Database
    ''' <summary>
    ''' One connection to a database and the commands run on it. Values are passed to ExecuteNonQuery
    ''' as parameters, named @p0, @p1 ... in the order they are given.
    ''' </summary>
    Public Class DbExecutor
        Implements IDisposable

        Public Enum DbTypeEnum
            MySql
        End Enum

        Private ReadOnly _connection As MySqlConnection

        Public ReadOnly Property CmdHelper As New DbCmdHelper

        Public Sub New(dbType As DbTypeEnum, connString As String)
            Select Case dbType
                Case DbTypeEnum.MySql
                    _connection = New MySqlConnection(connString)
            End Select
        End Sub

        Public Sub Open()
            _connection.Open()
        End Sub

        Public Sub Close()
            _connection.Close()
        End Sub

        Private Function CreateCommand(sql As String, values As Object()) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, _connection)
            For i As Integer = 0 To values.Length - 1
                ' Names follow position, so ExecuteNonQuery(sql, a, b) binds a to @p0 and b to
                ' @p1; every value is added, even if the text never uses it.
                cmd.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery(sql As String, ParamArray values As Object()) As Integer
            Using cmd As MySqlCommand = CreateCommand(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Runs a query into a table; withSchema also loads the columns' keys and constraints.</summary>
        Public Function ExecuteDataTable(sql As String, withSchema As Boolean) As DataTable
            Dim table As New DataTable
            Using cmd As MySqlCommand = CreateCommand(sql, {}), adapter As New MySqlDataAdapter(cmd)
                ' AddWithKey also reads primary keys and constraints into the table, while Add
                ' only creates the result's columns.
                adapter.MissingSchemaAction = If(withSchema, MissingSchemaAction.AddWithKey, MissingSchemaAction.Add)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _connection.Dispose()
        End Sub
    End Class

    Public Class DbCmdHelper
        Public Function DbSearch(dbName As String, colNames As IEnumerable(Of String), tableName As String, whereSql As String) As String
            Dim sql As String = $"select {String.Join(", ", colNames.Select(Function(col) $"`{col}`"))} from `{dbName}`.`{tableName}`"
            ' A null or empty whereSql gives an unfiltered select, and any other text is appended
            ' verbatim: columns a and b of table T in D with x=1 give select `a`, `b` from `D`.`T`
            ' where x=1.
            Return If(String.IsNullOrEmpty(whereSql), sql, $"{sql} where {whereSql}")
        End Function
    End Class
End Namespace
