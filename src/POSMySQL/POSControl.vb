Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Opens a new connection from the POSMySQL connection string on each call; the caller owns
        ''' it and must close it, as the sign-in page does with Using.
        ''' </summary>
        Public Function EstablishConnection() As MySql.Data.MySqlClient.MySqlConnection
            Dim cnn As New MySql.Data.MySqlClient.MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ''' <summary>
        ''' Runs the SQL with no parameter values, so the text must already hold every value it
        ''' needs.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Return DBParam.List(cnn, sql)
        End Function

        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection)
            DBParam.Execute(cnn, sql)
        End Sub

    End Class

    Public Class FormatClass
        ''' <summary>
        ''' Two decimals until FormatParam overwrites these from the settings table.
        ''' </summary>
        Public CurrencyFormat As String = "#,##0.00"
        Public MaterialQtyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction

        'ProgramPropertyValue of ProgramTypeID 3: PropertyID 11 the decimal digits of money, 12 those of material amounts
        Public Sub FormatParam(ByVal formatObject As FormatClass, ByVal langID As Integer, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection)
            Dim dt As DataTable = DBParam.List(cnn, "SELECT PropertyID, PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID IN (11,12) AND KeyID=1")
            For Each row As DataRow In dt.Rows
                ' PropertyValue 3 gives "#,##0.000"; 0 or less gives "#,##0", with no decimal
                ' point at all.
                Dim digits As String = "#,##0" & If(CInt(row("PropertyValue")) > 0, "." & New String("0"c, CInt(row("PropertyValue"))), "")
                If CInt(row("PropertyID")) = 11 Then
                    formatObject.CurrencyFormat = digits
                Else
                    formatObject.MaterialQtyFormat = digits
                End If
            Next
        End Sub

    End Class

    'Statements whose values go in as parameters @p0, @p1, ...
    Friend Module DBParam

        ''' <summary>
        ''' Builds the parameterised command, then lets the adapter fill a fresh table; with no rows
        ''' the table is empty, not Nothing.
        ''' </summary>
        Function List(ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(Command(cnn, sql, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        'Returns the id that an INSERT gave
        Function Execute(ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using cmd As MySql.Data.MySqlClient.MySqlCommand = Command(cnn, sql, values)
                cmd.ExecuteNonQuery()
                ' The id comes from the command that just ran, so it is read before the command is
                ' disposed at End Using.
                Return cmd.LastInsertedId
            End Using
        End Function

        Private Function Command(ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal sql As String, ByVal values() As Object) As MySql.Data.MySqlClient.MySqlCommand
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cnn)
            ' Values are named by position: values(0) becomes @p0 and values(1) becomes @p1; an
            ' empty ParamArray adds none and leaves the SQL as written.
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

    End Module

End Namespace
