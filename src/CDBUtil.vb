Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl
    ' Runs SQL on the caller's open connection; values go in as parameters.
    Public Class CDBUtil
        ''' <summary>
        ''' The command runs on the caller's connection, so temporary tables made earlier on that
        ''' connection stay visible to the query.
        ''' </summary>
        Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray params() As MySqlParameter) As DataTable
            Dim cmd As New MySqlCommand(sql, objCnn)
            ' With no parameters the ParamArray is empty and nothing is added.
            cmd.Parameters.AddRange(params)
            Dim tbl As New DataTable()
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(tbl)
            End Using
            List = tbl
        End Function

        Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray params() As MySqlParameter) As Integer
            Dim cmd As New MySqlCommand(sql, objCnn)
            cmd.Parameters.AddRange(params)
            ' Returns the number of rows affected, as reported by ExecuteNonQuery.
            sqlExecute = cmd.ExecuteNonQuery()
        End Function
    End Class
End Namespace
