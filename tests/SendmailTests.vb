''' <summary>
''' Checks the mail queue from both ends. Send and SendAdmin each add a sendmail row, storing the
''' text with ' turned to `, unless that text was already queued today. So a row from yesterday does
''' not block it, but a second call today, even to the admin, adds nothing, and an empty MailToAdm
''' makes SendAdmin fall back to a fixed recipient. SendQueue puts the two operator rows into one
''' mail and the admin row into another. It stamps each delivered row with a 14-digit mail_send and
''' leaves the row with an unusable recipient unstamped. Active repeats delivery every Intervallo,
''' while SendError mails at once and queues nothing.
''' </summary>
Public Class SendmailTests

    <Fact>
    Sub SendAndSendAdminQueueOneRowEach()
        Dim text As String = Unique("queued")
        Assert.True(Sendmail.Send("Subject", text))
        Assert.True(Sendmail.SendAdmin("Subject", "admin " & text))
        Dim row As DataRow = QueuedRows(text).Single()
        Assert.Equal("agent@localhost", row("mail_from"))
        Assert.Equal("operator@localhost", row("mail_to"))
        Assert.Equal("Subject", row("mail_subject"))
        Assert.StartsWith(Utility.DataGiorno(), row("mail_date").ToString())
        Assert.Equal("admin@localhost", QueuedRows("admin " & text).Single()("mail_to"))
    End Sub

    <Fact>
    Sub QueueSkipsTextsQueuedTodayAndFallsBackToAFixedAdmin()
        Dim text As String = Unique("it's")
        Dim stored As String = text.Replace("'", "`")
        Query("INSERT INTO sendmail (mail_date, mail_from, mail_to, mail_subject, mail_text) VALUES (@p0, @p1, @p1, @p2, @p3)",
              Utility.DataIso(Date.Now.AddDays(-1)), "agent@localhost", "yesterday", stored)
        Assert.True(Sendmail.Send("first", text))
        Assert.True(Sendmail.Send("second", text))
        Assert.True(Sendmail.SendAdmin("third", text))
        Assert.Equal({"yesterday", "first"}, QueuedRows(stored).Select(Function(r) r("mail_subject").ToString()))

        Dim other As String = Unique("fallback")
        WithOption("MailToAdm", "", Sub() Sendmail.SendAdmin("Subject", other))
        Assert.Equal("intranet.adm@mailhost.example", QueuedRows(other).Single()("mail_to"))
    End Sub

    <Fact>
    Sub DeliveryMailsOnePerPairAndStampsOnlySentRows()
        Dim first As String = Unique("first")
        Dim second As String = Unique("second")
        Dim admin As String = Unique("admin")
        Dim lost As String = Unique("lost")
        Sendmail.Send("one", first)
        Sendmail.Send("two", second)
        Sendmail.SendAdmin("three", admin)
        Query("INSERT INTO sendmail (mail_date, mail_from, mail_to, mail_subject, mail_text) VALUES (@p0, @p1, @p2, @p3, @p4)",
              Utility.DataOraGiorno(), "agent@localhost", "not an address", "four", lost)

        Dim mailer As New Sendmail
        mailer.SendQueue()
        Dim mail As String = Mails(first).Single()
        Assert.Contains(second, mail)
        Assert.Contains("To: operator@localhost", mail)
        Assert.DoesNotContain(admin, mail)
        For Each text As String In {first, second, admin}
            Assert.Matches("^\d{14}$", QueuedRows(text).Single()("mail_send").ToString())
        Next
        Assert.True(IsDBNull(QueuedRows(lost).Single()("mail_send")))
        Query("DELETE FROM sendmail WHERE mail_text = @p0", lost)

        ' The timer keeps running for the rest of the test run, so this comes last.
        Dim later As String = Unique("timer")
        Sendmail.Send("five", later)
        mailer.Intervallo = 1000
        mailer.Active()
        Thread.Sleep(4000)
        Assert.Matches("^\d{14}$", QueuedRows(later).Single()("mail_send").ToString())
        Assert.Single(Mails(later))
    End Sub

    <Fact>
    Sub SendErrorMailsAtOnceWithoutQueue()
        Dim text As String = Unique("it's urgent")
        Dim stored As String = text.Replace("'", "`")
        Assert.True(Sendmail.SendError("Error subject", text))
        Assert.Contains("To: errors@localhost", Mails(stored).Single())
        Assert.Empty(QueuedRows(stored))
    End Sub

End Class
