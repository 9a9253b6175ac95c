Namespace POSControl

    ''' <summary>
    ''' Runs SQL on an open connection, optionally inside a transaction. Errors go to the caller.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' Returns the rows of a query.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(sql, objCnn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(New MySqlCommand(sql, objCnn, objTrx))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Executes a statement that returns no rows.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            sqlExecute(sql, objCnn, Nothing)
        End Sub

        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction)
            Using cmd As New MySqlCommand(sql, objCnn, objTrx)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
