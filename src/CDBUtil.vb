Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    ''' <summary>
    ''' Opens the POS database named by the POSConnection connection string in Web.config, and runs
    ''' SQL on it with its values as the parameters @p0, @p1, ...
    ''' </summary>
    Public Class CDBUtil
        ''' <summary>
        ''' Each call opens a new connection from the POSConnection entry, and the caller owns it
        ''' and must close it; every method that takes objCnn expects it to be open already.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' A data adapter leaves an already open connection open after Fill. With a multi-statement
        ''' batch such as "INSERT ...; SELECT LAST_INSERT_ID()", the table receives the rows of the
        ''' SELECT, because the INSERT returns no result set.
        ''' </summary>
        Public Function List(sqlStatement As String, objCnn As MySqlConnection, ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(sqlStatement, objCnn, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Gives the affected row count. The class uses it for START TRANSACTION, COMMIT and
        ''' ROLLBACK too, which only work because every call shares the same connection.
        ''' </summary>
        Public Function sqlExecute(sqlStatement As String, objCnn As MySqlConnection, ParamArray values() As Object) As Integer
            Return NewCommand(sqlStatement, objCnn, values).ExecuteNonQuery()
        End Function

        Private Function NewCommand(sqlStatement As String, objCnn As MySqlConnection, values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sqlStatement, objCnn)
            For i As Integer = 0 To values.Length - 1
                ' Binding is by position: List("... @p0 AND @p1", cnn, 5, 7) binds @p0 to 5 and
                ' @p1 to 7. With no trailing arguments, ParamArray passes an empty array, so the
                ' loop adds nothing.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function
    End Class
End Namespace
