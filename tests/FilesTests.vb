''' <summary>
''' Covers FileTesto, whose Create appends to an existing file rather than replacing it and returns
''' False for an empty path. It also covers FilesMonitor, whose Monitor call blocks while the file
''' is held. Result is read only after Monitor returns. It is True once a handle opened with
''' FileShare.None is disposed after 7000 ms. It is False when the file is deleted during the wait,
''' in which case a sendmail row naming the path is queued for the admin recipient.
''' </summary>
Public Class FilesTests

    <Fact>
    Sub FileTestoCreatesAppendsAndCloses()
        Dim path As String = IO.Path.GetTempFileName()
        Dim writer As New FileTesto
        Assert.True(writer.Create(path))
        writer.WriteLine("one")
        writer.Close()
        Dim again As New FileTesto
        Assert.True(again.Create(path))
        again.WriteLine("two")
        again.Close()
        Assert.Equal({"one", "two"}, File.ReadAllLines(path))
        Assert.False(New FileTesto().Create(""))
        File.Delete(path)
    End Sub

    <Fact>
    Sub MonitorWaitsUntilTheFileIsReleased()
        Dim path As String = IO.Path.GetTempFileName()
        Dim holder As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Dim release As New Timer(Sub(state) holder.Dispose(), Nothing, 7000, Timeout.Infinite)
        Dim monitor As New FilesMonitor(path)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        monitor.Monitor()
        Assert.True(monitor.Result)
        Assert.True(watch.ElapsedMilliseconds > 7000)
        release.Dispose()
        File.Delete(path)
    End Sub

    <Fact>
    Sub MonitorReportsADeletedFileAndQueuesAnAdminMail()
        Dim path As String = IO.Path.GetTempFileName()
        Dim monitor As New FilesMonitor(path)
        Dim waiting As New Thread(AddressOf monitor.Monitor)
        waiting.Start()
        Thread.Sleep(1000)
        File.Delete(path)
        waiting.Join()
        Assert.False(monitor.Result)
        Dim row As DataRow = Query("SELECT * FROM sendmail WHERE mail_text LIKE @p0", "%" & path & "%").Select().Single()
        Assert.Equal("admin@localhost", row("mail_to"))
    End Sub

End Class
