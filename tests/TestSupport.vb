' Helpers for the tests: the test app.cfg, the sendmail table and the SMTP server's output.
Module TestSupport

    Function Unique(prefix As String) As String
        Return prefix & " " & Guid.NewGuid().ToString("N")
    End Function

    ' Runs body with one option of the app.cfg beside the tests changed, then writes the old value back.
    Sub WithOption(name As String, value As String, body As Action)
        Dim conf As New Config
        conf.Initialize("")
        Dim old As String = conf.GetOption(name)
        conf.SetOption(name, value)
        conf.Store()
        Try
            body()
        Finally
            conf.SetOption(name, old)
            conf.Store()
        End Try
    End Sub

    ' Runs parameterised SQL (@p0, @p1, ...) on the Db1 database, apart from the library.
    Function Query(sql As String, ParamArray values() As Object) As DataTable
        Dim conf As New Config
        conf.Initialize("")
        Using conn As New MySqlConnection(conf.GetOption("Db1")), cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Function QueuedRows(text As String) As DataRow()
        Return Query("SELECT * FROM sendmail WHERE mail_text = @p0 ORDER BY mail_id", text).Select()
    End Function

    ' Messages printed by the SMTP server (python3 -m aiosmtpd ... Debugging) into the file named by SMTP_LOG.
    Function Mails(containing As String) As String()
        Dim text As String = File.ReadAllText(Environment.GetEnvironmentVariable("SMTP_LOG"))
        Return text.Split({"---------- MESSAGE FOLLOWS ----------"}, StringSplitOptions.None).Where(Function(m) m.Contains(containing)).ToArray()
    End Function

End Module
