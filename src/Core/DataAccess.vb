Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    ' Connections to the database of the connection string "AntenatalDb" in web.config; values go as parameters @p0, @p1, …
    Friend Module DataAccess

        ''' <summary>
        ''' The caller owns the returned open connection and must dispose it.
        ''' </summary>
        Function OpenConnection() As NpgsqlConnection
            Dim con As New NpgsqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("AntenatalDb").ConnectionString)
            con.Open()
            Return con
        End Function

        ' Nothing and Date.MinValue (a date left empty) go as NULL.
        Function NewCommand(ByVal con As NpgsqlConnection, ByVal strSql As String, ByVal ParamArray values() As Object) As NpgsqlCommand
            ' Each value is bound by its index: values(0) to @p0, values(1) to @p1, and so on.
            Dim cmd As New NpgsqlCommand(strSql, con)
            For i As Integer = 0 To values.Length - 1
                ' Date.MinValue is the default of a Date property no one set, so an unfilled date
                ' is stored as NULL instead of year 1.
                If values(i) Is Nothing OrElse (TypeOf values(i) Is Date AndAlso values(i) = Date.MinValue) Then
                    cmd.Parameters.AddWithValue("p" & i, DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                End If
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The Using closes the connection and the adapter after Fill, so the returned table holds
        ''' no live connection.
        ''' </summary>
        Function GetDataTable(ByVal strSql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As NpgsqlConnection = OpenConnection(), da As New NpgsqlDataAdapter(NewCommand(con, strSql, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Module
End Namespace
