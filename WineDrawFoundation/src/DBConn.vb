Imports MySql.Data.MySqlClient

''' <summary>
''' The Players database, on the connection string named WineDraw.
''' </summary>
Public Module DBConn
    Private Function Connect() As MySqlConnection
        Return New MySqlConnection(ConfigurationManager.ConnectionStrings("WineDraw").ConnectionString)
    End Function

    Public Function ExecuteNonReader(sql As String) As Integer
        Using conn = Connect(), cmd As New MySqlCommand(sql, conn)
            conn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteDataTable(sql As String) As DataTable
        Dim table As New DataTable
        Using conn = Connect(), adapter As New MySqlDataAdapter(sql, conn)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' A SQL string literal of value: quoted, inner quotes doubled.
    ''' </summary>
    Public Function SqlParse(value As String) As String
        Return "'" & value.Replace("'", "''") & "'"
    End Function
End Module
