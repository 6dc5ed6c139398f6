Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' runs SQL on the database that Web.config names; the values go in as @p0, @p1, ...
    ''' </summary>
    Friend Module DataAccess
        Friend Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using Conn As New Npgsql.NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using Cmd As New Npgsql.NpgsqlCommand(Sql, Conn)
                    For i As Integer = 0 To Values.Length - 1
                        Cmd.Parameters.AddWithValue("p" & i, If(Values(i), DBNull.Value))
                    Next
                    Using Adapter As New Npgsql.NpgsqlDataAdapter(Cmd)
                        ' Fill opens the closed connection itself and closes it when done, and the
                        ' Using blocks dispose everything even if it throws.
                        Adapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Module

End Namespace
