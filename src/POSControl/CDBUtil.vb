Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' The program's database helper: opens the connection named in Web.config and runs SQL on it.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' Returns a connection that is already open, built from the "POSMySQL" connection string;
        ''' nothing here closes it, so the caller owns it and must dispose it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            ' The adapter runs strSQL on the caller's open connection and fills dt with the result
            ' rows; only the adapter is disposed, and the connection stays open.
            Using objAdapter As New MySqlDataAdapter(strSQL, objCnn)
                objAdapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As Integer
            Using objCmd As New MySqlCommand(strSQL, objCnn)
                ' Returns the number of rows the statement affected; the command is disposed on
                ' return and objCnn stays open for further calls.
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
