Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    'Runs SQL on the PostgreSQL database of the "MRD" connection string in Web.config; values go in as @p0, @p1, ...
    Friend Module DataAccess
        Private Function NewCommand(ByVal sql As String, ByVal values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, New NpgsqlConnection(ConfigurationManager.ConnectionStrings("MRD").ConnectionString))
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Function GetDataTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            ' The connection is taken from cmd so that the Using list disposes it too. Fill opens
            ' a closed connection itself, so this path never opens it.
            Using cmd As NpgsqlCommand = NewCommand(sql, values), con As NpgsqlConnection = cmd.Connection, da As New NpgsqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            ' A query that matches nothing returns an empty table, not Nothing.
            Return dt
        End Function

        Public Sub ExecuteNonQuery(ByVal sql As String, ByVal ParamArray values() As Object)
            Using cmd As NpgsqlCommand = NewCommand(sql, values), con As NpgsqlConnection = cmd.Connection
                ' ExecuteNonQuery needs an open connection, unlike Fill. The affected-row count is
                ' discarded, so a statement that matches no row raises no error.
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Module
End Namespace
