' Shows each job of the library once: run with mono and MONO_IOMAP=all, passing a subject and a text.
Module Program
    Sub Main(args As String())
        ' With no arguments the text carries the current DataOraGiorno stamp. Send skips a text
        ' already queued that day, so the stamp stops a rerun from being dropped, unless it falls
        ' in the same second.
        Dim subject As String = If(args.Length > 0, args(0), "Example")
        Dim text As String = If(args.Length > 1, args(1), "Queued by the example at " & Utility.DataOraGiorno())

        Dim conf As New Config
        conf.Initialize("")
        Console.WriteLine("Config " & conf.ConfigFileName & ": MailServer=" & conf.GetOption("MailServer") & " Debug=" & conf.GetOptionBoolean("Debug"))

        Dim log As New LogApp
        log.Log("Example started")
        Console.WriteLine("LogApp.LogFile: " & log.LogFile())

        Console.WriteLine("Sendmail.Send: " & Sendmail.Send(subject, text))
        Console.WriteLine("Sendmail.SendAdmin: " & Sendmail.SendAdmin(subject, "Admin copy: " & text))

        Dim db As New DataBase("db1")
        ' Rows whose mail_send is still null are the ones not yet delivered. Delivery stamps each
        ' sent row with a 14-digit value there.
        For Each row As DataRow In db.FillTable("SELECT mail_id, mail_to, mail_subject FROM sendmail WHERE mail_send IS NULL").Rows
            Console.WriteLine("  queue: " & String.Join(" | ", row.ItemArray))
        Next
        db.Close()

        Dim mailer As New Sendmail
        mailer.Intervallo = 2000
        mailer.Active()
        ' The sleep keeps Main running while the timer started by Active fires. In SendmailTests,
        ' an Intervallo of 1000 with a 4000 ms sleep was enough for delivery.
        Thread.Sleep(5000)
        Console.WriteLine("Sendmail.Active: queue delivered, see the SMTP server's output")

        ' Unlike Send and SendAdmin, this mails at once and adds no sendmail row.
        Console.WriteLine("Sendmail.SendError: " & Sendmail.SendError(subject, "Immediate: " & text))

        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Utility.NormFileName("Example File.TXT"))
        Dim writer As New FileTesto
        Console.WriteLine("FileTesto.Create " & file & ": " & writer.Create(file))
        writer.WriteLine(text)
        ' Closing before monitoring matters, because Monitor waits for as long as another handle
        ' holds the file.
        writer.Close()
        Dim monitor As New FilesMonitor(file)
        monitor.Monitor()
        Console.WriteLine("FilesMonitor.Result: " & monitor.Result)

        ' FormatDataOra needs the full 14-digit stamp and reorders it day first, so 20260304050607
        ' becomes 04-03-2026 05:06:07. An 8-character input throws instead.
        Console.WriteLine("Utility.FormatDataOra: " & Utility.FormatDataOra(Utility.DataOraGiorno()))
    End Sub
End Module
