Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Runs one parameterised query on the hospital database; values bind to @p0, @p1, ...</summary>
    Friend Module DataAccess
        ''' <summary>
        ''' Callers also pass UPDATE statements through here, such as UpdateBillForPrint, and ignore
        ''' the empty table that comes back.
        ''' </summary>
        Friend Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            ' Each call opens its own connection, and Using closes it. A missing "Hospital"
            ' connection string throws here before any query runs.
            Using con As New SqliteConnection(ConfigurationManager.ConnectionStrings("Hospital").ConnectionString)
                Dim cmd As New SqliteCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    ' Nothing binds as DBNull, so SQL sees NULL. The name follows position: the
                    ' third value binds to @p2.
                    cmd.Parameters.AddWithValue("@p" & i, IIf(IsNothing(values(i)), DBNull.Value, values(i)))
                Next
                Dim adapter As New SqliteDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Module
End Namespace
