Namespace POSMySQL.POSControl

    'Opens the POS database and runs its SQL; values go in as parameters @p0, @p1, ... in the order given.
    Public Class CDBUtil

        'The connection string "POSDB" of web.config.
        Public Function EstablishConnection() As MySqlConnection
            ' The connection is returned already open and nothing here closes it, so the caller
            ' owns it and must close it when done.
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POSDB").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ''' <summary>
        ''' Runs a query outside any transaction and returns all its rows. An empty result gives a
        ''' table with no rows. The callers in this program read Rows(0) only from aggregate
        ''' queries, which always return one row.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(sql, objCnn, Nothing, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns how many rows the statement changed. Pass the transaction that was opened on
        ''' objCnn, or Nothing to run the statement outside one.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal transaction As MySqlTransaction, ByVal ParamArray values() As Object) As Integer
            Return NewCommand(sql, objCnn, transaction, values).ExecuteNonQuery()
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal transaction As MySqlTransaction, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, objCnn, transaction)
            ' Parameters are named by position, so List(sql, cnn, shopID, "3,5") binds @p0 to
            ' shopID and @p1 to "3,5". With no values, the loop does not run and the SQL runs as
            ' written.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

    End Class

    Public Class FormatClass
    End Class

End Namespace
