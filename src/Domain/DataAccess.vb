Namespace Cylaza.Mediware.CAS.Domain
    ' Runs one query on the database that Web.config names; values(i) is passed as parameter @p<i>.
    Friend Module DataAccess

        Friend Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using Con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("TheatreDB").ConnectionString)
                Using Cmd As New NpgsqlCommand(Sql, Con)
                    For i As Integer = 0 To Values.Length - 1
                        Cmd.Parameters.AddWithValue("p" & i, If(Values(i), DBNull.Value))
                    Next
                    Using Adapter As New NpgsqlDataAdapter(Cmd)
                        Adapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

        ' Turns the page's quoted SQL list (A','B or 'A','B) back into its values.
        Friend Function SplitCodes(ByVal QuotedList As String) As String()
            Return If(QuotedList, "").Replace("'", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

    End Module
End Namespace
