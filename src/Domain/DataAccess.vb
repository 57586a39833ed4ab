Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Runs the BLL classes' SQL against the PostgreSQL database of the ConnectionString setting.
    ''' Value i of values is parameter @p(i) of the SQL.
    ''' </summary>
    Friend Module DataAccess

        ''' <summary>
        ''' Makes a command on a fresh connection to the "ConnectionString" entry, binds every value
        ''' and opens the connection before returning; the caller owns both objects and must dispose
        ''' them.
        ''' </summary>
        Private Function OpenCommand(ByVal sql As String, ByVal values As Object()) As NpgsqlCommand
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
            Dim cmd As New NpgsqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                ' Value i becomes parameter p(i), so its place in values must match @p(i) in the
                ' SQL; Nothing is sent as DBNull.Value, which the database reads as NULL.
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            con.Open()
            Return cmd
        End Function

        Friend Function GetTable(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
            Dim dt As New DataTable
            ' The second Using takes the command's connection, so it is closed and disposed even
            ' when Fill throws.
            Using cmd As NpgsqlCommand = OpenCommand(sql, values), con As NpgsqlConnection = cmd.Connection
                Using adapter As New NpgsqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Friend Function Execute(ByVal sql As String, ByVal ParamArray values As Object()) As Integer
            Using cmd As NpgsqlCommand = OpenCommand(sql, values), con As NpgsqlConnection = cmd.Connection
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Module

End Namespace
