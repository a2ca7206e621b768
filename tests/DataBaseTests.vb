''' <summary>
''' Exercises DataBase on one connection held open from Open to Close, so a temporary table made by
''' one call is still there for the next. With rows 7 and 9, ExecuteNonQuery gives the affected
''' count and ExecuteScalar the first value, or 0 when nothing matches. ExecuteReader reports
''' whether any row came back, and FillTable keeps query order. Against a port where nothing
''' listens, the calls return -1, -1, False and an empty table instead of throwing, and Status reads
''' Broken. The SMTP output then gains exactly one mail with the FillTable connection-error subject.
''' </summary>
Public Class DataBaseTests

    <Fact>
    Sub RunsCommandsOnOneOpenConnection()
        Dim db As New DataBase("DB1")
        db.Open()
        Assert.Equal(ConnectionState.Open, db.Status)
        ' A temporary table lives only as long as the connection that made it.
        Assert.Equal(0, db.ExecuteNonQuery("CREATE TEMPORARY TABLE numbers (n INT)"))
        Assert.Equal(2, db.ExecuteNonQuery("INSERT INTO numbers VALUES (7), (9)"))
        Assert.Equal(7, db.ExecuteScalar("SELECT n FROM numbers ORDER BY n"))
        Assert.Equal(0, db.ExecuteScalar("SELECT n FROM numbers WHERE n > 100"))
        Assert.True(db.ExecuteReader("SELECT n FROM numbers"))
        Assert.False(db.ExecuteReader("SELECT n FROM numbers WHERE n > 100"))
        Dim table As DataTable = db.FillTable("SELECT n FROM numbers ORDER BY n DESC")
        Assert.Equal({9, 7}, table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("n"))))
        db.Close()
        Assert.Equal(ConnectionState.Closed, db.Status)
    End Sub

    <Fact>
    Sub FailedConnectionGivesFailureValuesAndErrorMail()
        ' Db2 in the tests' app.cfg names a port where nothing listens.
        Dim db As New DataBase("db2")
        Dim subject As String = "Subject: DataBase/FillTable: ERRORE CONNESSIONE"
        Dim before As Integer = Mails(subject).Length
        Assert.Equal(-1, db.ExecuteNonQuery("DO 1"))
        Assert.Equal(-1, db.ExecuteScalar("SELECT 1"))
        Assert.False(db.ExecuteReader("SELECT 1"))
        Dim table As DataTable = db.FillTable("SELECT 1")
        Assert.Equal(0, table.Columns.Count)
        Assert.Equal(0, table.Rows.Count)
        Assert.Equal(ConnectionState.Broken, db.Status)
        Dim mail As String = Mails(subject).Skip(before).Single()
        Assert.Contains("port=1", mail)
        Assert.DoesNotContain("secret-db2", mail)
    End Sub

End Class
