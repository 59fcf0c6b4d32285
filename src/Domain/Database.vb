Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>Runs a query on the hospital's database (connection string "EMR" in web.config).</summary>
    Friend Module Database

        Friend Function Fill(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
            Using command As New NpgsqlCommand(sql)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Return Fill(command)
            End Using
        End Function

        ''' <summary>
        ''' Each call opens its own connection from the EMR string and closes it on leaving, while
        ''' the filled DataTable is disconnected and outlives it. The command's Connection is
        ''' overwritten.
        ''' </summary>
        Friend Function Fill(ByVal command As NpgsqlCommand) As DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
                connection.Open()
                command.Connection = connection
                Dim table As New DataTable
                Using adapter As New NpgsqlDataAdapter(command)
                    adapter.Fill(table)
                End Using
                Return table
            End Using
        End Function

    End Module

End Namespace
