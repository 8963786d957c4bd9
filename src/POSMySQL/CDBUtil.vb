Namespace POSMySQL.POSControl
    ' The project's database helper: connections from the connection string "POSMySQL" in Web.config.
    Public Class CDBUtil
        ''' <summary>
        ''' Opens the connection before returning it, so the caller gets a live connection and owns
        ''' it, including closing it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ''' <summary>
        ''' The adapter runs the sql text exactly as given on the caller's connection and fills a
        ''' new DataTable with the result, which is returned even when it has no rows.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(sql, cnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Runs the statement on the caller's already open connection; the count of affected rows
        ''' that ExecuteNonQuery returns is discarded.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
