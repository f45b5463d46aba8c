Imports System.IO
Imports Mono.Data.Sqlite

' Helpers the test projects share (linked into each): a free loopback port and SQL straight on the database of a folder.
Friend Module TestDb
    Friend Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ' Runs SQL on dir's bmdghost.gdb past the code under test (args bind to ?); a select returns its first value. WAL as the
    ' Jet stand-in opens it: a connection without it switches the journal mode back, which needs the database to itself.
    Friend Function Sql(dir As String, cmdText As String, ParamArray args() As Object) As Object
        Using con As New SqliteConnection("Data Source=" & Path.Combine(dir, "bmdghost.gdb") & ";Journal Mode=WAL"), cmd = con.CreateCommand()
            con.Open()
            cmd.CommandText = cmdText
            For Each a In args : cmd.Parameters.Add(New SqliteParameter With {.Value = a}) : Next
            Return If(cmdText.StartsWith("select"), cmd.ExecuteScalar(), cmd.ExecuteNonQuery())
        End Using
    End Function

    ' Makes dir's database from the shipped schema, then runs more.
    Friend Sub MakeDb(dir As String, Optional more As String = "")
        Sql(dir, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bmdghost.sql")) & more)
    End Sub
End Module
