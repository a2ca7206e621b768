''' <summary>
''' Pins Utility's string, date and host helpers to worked values. Paths are lower-cased with spaces
''' and dashes made underscores, and NormFileName also drops the folder. NormalizzaAlfanumerici
''' drops è along with the dash and space, and IsNumeric accepts 0123 but not -1, 1.5 or an empty
''' string. From 2026-03-04 05:06:07, DataIso gives 20260304050607, which FormatDataOra and the
''' ConvIso2 pair reorder day first. Too-short input gives an empty string from the ConvIso2 pair
''' but an ArgumentOutOfRangeException from FormatDataOra. ExceptionMager returns True and writes
''' the note and the exception message to the LogApp file.
''' </summary>
Public Class UtilityTests

    <Fact>
    Sub TextHelpersCleanNamesAndStrings()
        ' Doubled separators, dots and underscores are each cut to one.
        Assert.Equal("c:\my_docs\a_b.txt", Utility.NormFilePath("C:\My  Docs\\a-b..txt"))
        Assert.Equal("report_1.pdf", Utility.NormFileName("C:\dir\Report  -1..PDF"))
        Assert.Equal("aB9", Utility.NormalizzaAlfanumerici("a-B 9è"))
        Assert.Equal("abc", Utility.NormalizzaStringa("a b" & vbTab & "c"))
        Assert.True(Utility.IsNumeric("0123"))
        Assert.False(Utility.IsNumeric("-1"))
        Assert.False(Utility.IsNumeric("1.5"))
        Assert.False(Utility.IsNumeric(""))
        Assert.Equal("it`s", Utility.DbSafe("it's"))
    End Sub

    <Fact>
    Sub DatesConvertBetweenCompactAndReadableForms()
        Dim moment As New DateTime(2026, 3, 4, 5, 6, 7)
        Assert.Equal("20260304050607", Utility.DataIso(moment))
        Assert.Equal("2026-03-04 05:06:07", Utility.DataDb(moment))
        Assert.Equal("04-03-2026 05:06:07", Utility.FormatDataOra("20260304050607"))
        Assert.Equal("04/03/2026", Utility.ConvIso2Data("20260304050607"))
        Assert.Equal("04/03/2026 05:06:07", Utility.ConvIso2DataOra("20260304050607"))
        Assert.Equal("0000-00-00 00:00:00", Utility.DataDbZero())
        Assert.Equal(Date.Today.ToString("yyyyMMdd"), Utility.DataGiorno())
        Assert.Matches("^" & Utility.DataGiorno() & "\d{6}$", Utility.DataOraGiorno())
    End Sub

    <Fact>
    Sub DatesRejectShortInput()
        Assert.Equal("", Utility.ConvIso2Data("2026030"))
        Assert.Equal("", Utility.ConvIso2DataOra("20260304"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Utility.FormatDataOra("20260304"))
    End Sub

    <Fact>
    Sub MachineHelpersDescribeThisHost()
        Assert.Contains(Utility.GetBitCPU(), {"32", "64"})
        Assert.Equal(Environment.MachineName, Utility.GetMachineName)
        Assert.NotNull(Net.IPAddress.Parse(Utility.GetIPAddress))
        Dim path As String = IO.Path.GetTempFileName()
        Assert.Equal("", Utility.GetFileOwner(path))
        Assert.False(New Utility().IsFileCompressed(path))
        File.Delete(path)
    End Sub

    <Fact>
    Sub ExceptionMagerLogsTheException()
        Dim message As String = Unique("boom")
        Try
            Throw New InvalidOperationException(message)
        Catch ex As Exception
            Assert.True(Utility.ExceptionMager(ex, "note"))
        End Try
        Assert.Contains("ECCEZIONE note -- Error=" & message, File.ReadAllText(New LogApp().LogFile()))
    End Sub

End Class
