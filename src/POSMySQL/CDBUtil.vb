Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Wraps a MySQL connection and two calls: a query that fills a table and a statement that
    ''' returns nothing, both taking their values as MySqlParameter objects instead of splicing them
    ''' into the SQL.
    ''' </summary>
    Public Class CDBUtil

        ' Opens the connection named "POS" in Web.config.
        Public Function EstablishConnection() As MySqlConnection
            ' The caller owns the open connection and must close it.
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray objParams() As MySqlParameter) As DataTable
            Dim dtData As New DataTable
            Using objAdapter As New MySqlDataAdapter(strSQL, objCnn)
                objAdapter.SelectCommand.Parameters.AddRange(objParams)
                objAdapter.Fill(dtData)
            End Using
            Return dtData
        End Function

        ''' <summary>
        ''' The connection must already be open; with no parameters the SQL runs as written.
        ''' </summary>
        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray objParams() As MySqlParameter)
            Using objCmd As New MySqlCommand(strSQL, objCnn)
                objCmd.Parameters.AddRange(objParams)
                objCmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
