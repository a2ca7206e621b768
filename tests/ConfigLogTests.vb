''' <summary>
''' Checks that Config keeps options across Initialize and Store, and that LogApp appends to and
''' rotates its file. A path with no file starts with no options, and the last SetOption for a name
''' wins. Store with a path also moves ConfigFileName there, so a later Initialize of the copy reads
''' the same value. Typed reads give False or 0 rather than failing: a padded TRUE is true but 1 is
''' not, and 5000000000 overflows Int32 to 0 yet reads whole as Long. Log and LocalLog add date|text
''' lines to ClassiFT.log, which Log renames with a 14-digit prefix once it exceeds 5000000 bytes.
''' </summary>
Public Class ConfigLogTests

    <Fact>
    Sub ConfigStartsEmptyStoresAndReadsBack()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Unique("cfg").Replace(" ", "_") & ".cfg")
        Dim conf As New Config
        conf.Initialize(path)
        Assert.Equal("", conf.GetOption("Db1"))
        conf.Store()
        conf.Initialize(path)
        Assert.Equal("", conf.GetOption("Db1"))
        conf.SetOption("Db1", "first")
        conf.SetOption("Db1", "second")
        conf.Store()
        Assert.Equal(path, conf.ConfigFileName)

        Dim copy As String = path & ".copy"
        Dim reread As New Config
        reread.Initialize(path)
        Assert.Equal("second", reread.GetOption("Db1"))
        reread.Store(copy)
        Assert.Equal(copy, reread.ConfigFileName)
        Dim third As New Config
        third.Initialize(copy)
        Assert.Equal("second", third.GetOption("Db1"))
        File.Delete(path)
        File.Delete(copy)
    End Sub

    <Fact>
    Sub TypedReadsGiveFalseOrZeroForMissingEmptyAndUnparsable()
        Dim conf As New Config
        conf.Initialize(IO.Path.Combine(IO.Path.GetTempPath(), "missing.cfg"))
        conf.SetOption("Flag", " TRUE ")
        conf.SetOption("One", "1")
        conf.SetOption("Empty", "")
        conf.SetOption("Spaced", " 42 ")
        conf.SetOption("Decimal", "4.2")
        conf.SetOption("Big", "5000000000")
        Assert.True(conf.GetOptionBoolean("Flag"))
        Assert.False(conf.GetOptionBoolean("One"))
        Assert.False(conf.GetOptionBoolean("Missing"))
        Assert.Equal(42, conf.GetOptionInt32("Spaced"))
        Assert.Equal(0, conf.GetOptionInt32("Decimal"))
        Assert.Equal(0, conf.GetOptionInt32("Empty"))
        Assert.Equal(0, conf.GetOptionInt32("Missing"))
        Assert.Equal(0, conf.GetOptionInt32("Big"))
        Assert.Equal(5000000000L, conf.GetOptionLong("Big"))
        Assert.Equal(0L, conf.GetOptionLong("Decimal"))
    End Sub

    <Fact>
    Sub LogAppendsDatedLinesAndDumps()
        Dim log As New LogApp
        Dim first As String = Unique("log")
        Dim second As String = Unique("local")
        log.Log(first)
        LogApp.LocalLog(second)
        Assert.EndsWith("ClassiFT.log", log.LogFile())
        Dim lines As String() = File.ReadAllLines(log.LogFile())
        Assert.Contains(lines, Function(l) Text.RegularExpressions.Regex.IsMatch(l, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\|" & first & "$"))
        Assert.Contains(lines, Function(l) l.EndsWith("|" & second))

        Dim output As New StringWriter
        Dim original As TextWriter = Console.Out
        Console.SetOut(output)
        Try
            log.DumpLog(New StreamReader(log.LogFile()))
        Finally
            Console.SetOut(original)
        End Try
        Assert.Contains(first, output.ToString())
    End Sub

    <Fact>
    Sub LogRenamesItsFileAboveFiveMillionBytes()
        Dim log As New LogApp
        Dim folder As String = Path.GetDirectoryName(log.LogFile())
        Dim earlier As String() = Directory.GetFiles(folder, "*_ClassiFT.log")
        File.WriteAllText(log.LogFile(), New String("x"c, 5000001))
        Dim message As String = Unique("after rotation")
        log.Log(message)
        Dim rotated As String() = Directory.GetFiles(folder, "*_ClassiFT.log").Except(earlier).ToArray()
        Assert.Single(rotated)
        Assert.Matches("/\d{14}_ClassiFT\.log$", rotated(0))
        Assert.True(New FileInfo(rotated(0)).Length > 5000000)
        Assert.True(New FileInfo(log.LogFile()).Length < 5000000)
        Assert.Contains("|" & message, File.ReadAllText(log.LogFile()))
        File.Delete(rotated(0))
    End Sub

End Class
