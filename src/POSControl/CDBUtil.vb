Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' The page's MySQL access: one connection from the "POSMySQL" connection string in Web.config,
    ''' then queries and statements run on it.
    ''' </summary>
    Public Class CDBUtil

        Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(sql, objCnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
