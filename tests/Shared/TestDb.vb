Imports MySql.Data.MySqlClient

' The MariaDB that tests/run.sh starts for the tests: TEST_DB_PORT on 127.0.0.1, user root, no password.
Public Module TestDb
    Public ReadOnly Port As String = If(Environment.GetEnvironmentVariable("TEST_DB_PORT"), "3409")

    ' A folder of this test run (under XDG_DATA_HOME, which tests/run.sh makes per run).
    Public Function Folder(name As String) As String
        Dim dir = IO.Path.Combine(If(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), IO.Path.GetTempPath()), name)
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Files cups-pdf has printed for this user ($HOME/PDF, made by the first job); with a count taken
    ' before, waits up to 30 s for a new one.
    Public Function Pdfs(Optional before As Integer = -1) As Integer
        Dim dir = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF"), n = 0
        For i = 1 To 300
            n = If(IO.Directory.Exists(dir), IO.Directory.GetFiles(dir).Length, 0)
            If n > before Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return n
    End Function

    ' The text of a printed receipt holding `inv` (cups-pdf's files since the given time, read by
    ' pdftotext); waits up to 30 s for it.
    Public Function Receipt(inv As String, since As Date) As String
        Dim dir = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        For i = 1 To 300
            For Each pdf In If(IO.Directory.Exists(dir), IO.Directory.GetFiles(dir, "*.pdf"), New String() {}).Where(Function(x) IO.File.GetLastWriteTime(x) >= since)
                Using p = Process.Start(New ProcessStartInfo("pdftotext", $"""{pdf}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    Dim text = p.StandardOutput.ReadToEnd()
                    If text.Contains(inv) Then Return text
                End Using
            Next
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    ' The SMTP server that tests/run.sh starts: its port, and what it has received (waits up to 10 s for `expect`).
    Public ReadOnly SmtpPort As String = If(Environment.GetEnvironmentVariable("TEST_SMTP_PORT"), "2525")
    Public Function Mail(expect As String) As String
        Dim log = If(Environment.GetEnvironmentVariable("TEST_SMTP_LOG"), ""), text = ""
        For i = 1 To 100
            text = If(IO.File.Exists(log), IO.File.ReadAllText(log), "")
            If text.Contains(expect) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return text
    End Function

    Public Function ConnString(dbName As String) As String
        Return $"Server=127.0.0.1;Port={Port};Database={dbName};Uid=root;Pwd=;Charset=utf8;"
    End Function

    Public Function Scalar(dbName As String, sql As String, ParamArray args() As Object) As Object
        Using c As New MySqlConnection(ConnString(dbName))
            c.Open()
            Using cmd As New MySqlCommand(sql, c)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Dim r = cmd.ExecuteScalar()
                Return If(IsDBNull(r), Nothing, r)
            End Using
        End Using
    End Function

    Public Sub Exec(dbName As String, sql As String, ParamArray args() As Object)
        Using c As New MySqlConnection(ConnString(dbName))
            c.Open()
            Using cmd As New MySqlCommand(sql, c)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
