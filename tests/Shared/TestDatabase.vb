' Shared by the VB test projects that link it (<Compile Include="../Shared/TestDatabase.vb" Link="TestDatabase.vb" />).
Friend Module TestDatabase

    ''' <summary>Runs <paramref name="sql"/> on <paramref name="conn"/> and returns the first value of its answer.</summary>
    Friend Function Exec(conn As MySql.Data.MySqlClient.MySqlConnection, sql As String) As Object
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
