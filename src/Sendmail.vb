' Queues notification e-mails in the sendmail table and delivers them on a timer, merging every
' pending row that shares a sender and recipient into one message. Send and SendAdmin insert a
' row, unless a row with the same text already exists for the current day. SendError skips the
' table and sends straight through SMTP. Active arms a Timers.Timer whose Elapsed event runs
' SyncTime, which starts Sending on a background thread unless the previous one is still alive;
' SendQueue runs Sending on the caller's thread. Sending marks each delivered row by writing a
' compact timestamp into mail_send, so later runs only pick up rows where that column is null or
' empty.
Imports ClassiFT.Utility
Imports ClassiFT.LogApp
Imports System.Threading
Imports System.Timers
Imports System.Data.OleDb
Imports System.Net.Mail

Public Class Sendmail

    ''' <summary>
    ''' Timer interval in milliseconds once the constructor has run. Active copies it into the
    ''' timer, so a value set through Intervallo takes effect only on the next Active call.
    ''' </summary>
    Dim lIntervallo As Long

    Private MyConf As New Config
    ''' <summary>
    ''' The 1000 ms given here is replaced by Active before the timer is enabled.
    ''' </summary>
    Private tempo As New Timers.Timer(1000)
    Private MyLogs As New LogApp
    ''' <summary>
    ''' Read from config in the constructor and exposed through Debug. Sending, Email and the shared
    ''' methods each read their own Debug option, so this field changes none of their logging.
    ''' </summary>
    Private bDebug As Boolean = False
    ''' <summary>
    ''' Last delivery thread started by SyncTime, kept so that the next tick can tell whether it is
    ''' still running.
    ''' </summary>
    Private tSending As Thread

    Sub New()
        MyConf.Initialize("")
        lIntervallo = 240

        If (lIntervallo < 1) Then
            lIntervallo = 480
        End If

        bDebug = MyConf.GetOptionBoolean("Debug")
        ' Converts minutes to milliseconds: 240 * 60000 = 14,400,000 ms, so the timer fires every
        ' four hours.
        lIntervallo = (lIntervallo * 60000)

    End Sub

    Public Property Debug() As Boolean
        Get
            Return bDebug
        End Get
        Set(ByVal value As Boolean)
            bDebug = value
        End Set
    End Property

    ''' <summary>
    ''' Holds milliseconds, not minutes, because the constructor has already multiplied the
    ''' configured value.
    ''' </summary>
    Public Property Intervallo() As Long
        Get
            Return lIntervallo
        End Get
        Set(ByVal value As Long)
            lIntervallo = value
        End Set
    End Property

    'Avvio thread di invio e-mail
    Public Sub Active()
        tempo.Interval = lIntervallo
        tempo.Enabled = True
        ' Each call adds one more handler, so calling Active twice makes every tick run SyncTime
        ' twice.
        AddHandler tempo.Elapsed, AddressOf SyncTime
    End Sub

    'Avvio thread Invio e-mail
    Public Sub SyncTime(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)

        'Avvio del thread di invio e-mail
        MyLogs.Log("SendMail: ...")

        ' When the previous timer-started run is still alive, this tick is skipped. Runs started
        ' through SendQueue are not stored in tSending and are not checked here.
        Try
            'Esco se il thread precedente è ancora attivo
            If tSending.IsAlive Then
                MyLogs.Log("Sendmail: precedente INVIO IN CORSO")
                Exit Sub
            End If
        Catch ex As Exception
            MyLogs.Log(ex.TargetSite.ToString & ": ECCEZIONE Sendmail " & ex.Message & " " & ex.StackTrace)
        End Try

        tSending = New Thread(AddressOf Sending)
        tSending.Name = "Sendmail"
        ' STA apartment, and IsBackground below, so a running delivery does not keep the process
        ' alive at exit.
        tSending.SetApartmentState(ApartmentState.STA)
        MyLogs.Log("Sendmail: AVVIA Invio Email")
        tSending.IsBackground = True
        tSending.Start()
        Thread.Sleep(1000)

    End Sub

    'Invio il contenuto della coda in tempo reale
    Public Sub SendQueue()
        ' Runs Sending synchronously on the caller's thread, independent of the timer and of
        ' tSending.
        Sending()
    End Sub

    ''' <summary>
    ''' Reads every unsent row, groups the rows by sender plus recipient into one text per pair,
    ''' sends one e-mail per pair through Email, and only after a successful send stamps mail_send
    ''' on every row id in that pair's text. Uses its own local Config, LogApp and Debug flag rather
    ''' than the class fields.
    ''' </summary>
    Private Sub Sending()

        'Invio delle e-mail in coda
        Dim MyConfig As New Config
        Dim MyLogs As New LogApp
        Dim bDebug As Boolean = False
        Dim strSQL As String
        Dim MyDb As New DataBase("db1")
        Dim DtMail As DataTable

        Dim strDataOra As String
        Dim strData As String
        Dim strId As String
        Dim strFrom As String
        Dim strTo As String
        Dim strOggetto As String
        Dim strTesto As String
        Dim strDataEvento As String
        Dim strKey As String
        Dim strPacchetto As String
        Dim strOutput As String
        Dim ElencoMails As New Hashtable
        Dim Lines As Array
        Dim strRiga As String
        ' Ends each row's package inside a pair's accumulated text.
        Dim strPacchettoTerm As String = "¶"
        ' Separates the id from the package body, and the sender from the recipient in the
        ' grouping key.
        Dim strMailTerm As String = "§"
        Dim strNewLine As String = vbCrLf

        Try
            MyConfig.Initialize("")
            bDebug = MyConfig.GetOptionBoolean("Debug")
            strData = DataGiorno()
            strDataOra = DataOraGiorno()

            'Estrazione messaggi da inviare
            strSQL = "SELECT * FROM sendmail WHERE (mail_send IS NULL OR mail_send = '' ) "
            DtMail = MyDb.FillTable(strSQL)

            If DtMail.Rows.Count > 0 Then

                'Loop estrazione dati e clausola di diversità inoltro
                For Each MyRow As DataRow In DtMail.Rows
                    strId = MyRow("mail_id").ToString
                    strFrom = MyRow("mail_from").ToString
                    strTo = MyRow("mail_to").ToString
                    strOggetto = MyRow("mail_subject").ToString
                    strTesto = MyRow("mail_text").ToString
                    ' mail_date must hold at least 14 characters (compact YYYYMMDDhhmmss). A
                    ' shorter value throws, and the outer Catch ends the whole run with no further
                    ' row marked as sent.
                    strDataEvento = FormatDataOra(MyRow("mail_date").ToString)

                    ' Rows with the same sender and the same recipient share this key and end up
                    ' in one e-mail.
                    strKey = strFrom & strMailTerm & strTo
                    ' For ids 5 and 7 with the same key, the stored value becomes
                    ' "5§----…text¶7§----…text¶". The id before each § lets the update loop find
                    ' the rows again.
                    strPacchetto = strId & strMailTerm & "--------------------" & strNewLine & strDataEvento & " " & strOggetto & strNewLine & strTesto & strNewLine & strNewLine
                    strPacchetto &= strPacchettoTerm

                    ' Appending keeps the packages of one pair in the order FillTable returned
                    ' them.
                    If ElencoMails.ContainsKey(strKey) Then
                        ElencoMails(strKey) = ElencoMails(strKey).ToString & strPacchetto
                    Else
                        Call ElencoMails.Add(strKey, strPacchetto)
                    End If

                Next

                'Elementi inseriti nella hashtable
                For Each MyItem As DictionaryEntry In ElencoMails

                    'Invio mail unificata

                    'Estrazione della key
                    strKey = MyItem.Key.ToString
                    strFrom = strKey.Split(strMailTerm).GetValue(0).ToString
                    strTo = strKey.Split(strMailTerm).GetValue(1).ToString

                    'Estrazione del contenuto
                    strOutput = MyItem.Value.ToString

                    'Rimozione di eventuali caratteri separatori all'interno del contenuto
                    strOutput = strOutput.Replace(strMailTerm, vbNullChar)
                    ' Only the separators are replaced. The id digits stay in the body, each now
                    ' followed by a NUL character where § was.
                    strOutput = strOutput.Replace(strPacchettoTerm, vbNullChar)

                    'Invio e-mail
                    If Email(strFrom, strTo, "Produzione: elenco ultimi avvisi", strOutput) Then
                        ' Rows are marked only when Email reports success. After a failed send
                        ' they stay pending and are retried on the next run.
                        If bDebug Then
                            If strOutput.Length > 100 Then
                                ' The debug log shows at most the first 99 characters once the
                                ' body exceeds 100.
                                strOutput = strOutput.Substring(0, 99)
                            End If
                            MyLogs.Log("Sendmail: Inviata mail a: " & strTo & " Messaggio: " & strOutput)
                        End If

                        'Update tempo invio - perché comunque funzioni
                        strOutput = MyItem.Value.ToString
                        ' Re-reads the original value because strOutput has lost its separators.
                        ' The empty piece after the last ¶ is skipped by the length test.
                        Lines = strOutput.Split(strPacchettoTerm)

                        For Each strRiga In Lines
                            If strRiga.ToString.Length > 1 Then
                                ' The id is the part before the first §.
                                strId = strRiga.Split(strMailTerm).GetValue(0).ToString
                                strTesto = strRiga.Split(strMailTerm).GetValue(1).ToString

                                'Update tempo invio
                                strSQL = "UPDATE sendmail SET "
                                ' DataOraGiorno is called per row, so rows of one e-mail can get
                                ' timestamps a second or more apart.
                                strSQL &= "mail_send='" & DataOraGiorno() & "' "
                                strSQL &= "WHERE mail_id = " & strId.ToString

                                ' A failed update is only logged. That row stays pending and will
                                ' be included again in the next e-mail.
                                If MyDb.ExecuteNonQuery(strSQL) < 1 Then
                                    MyLogs.Log("Errore AGGIORNAMENTO Data invio Mail: strSQL=" & strSQL)
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            MyDb.Close()
            MyDb = Nothing

        Catch ex As Exception
            ' Any exception is written to the application log and the Windows event log. Rows
            ' already stamped stay stamped, and the rest remain pending.
            strOutput = ex.TargetSite.ToString & ": " & "ERRORE invio Mail " & ex.Message & " - " & ex.StackTrace
            MyLogs.Log(strOutput)
            System.Diagnostics.EventLog.WriteEntry("FilesAgent", strOutput, EventLogEntryType.Error)
            MyDb.Close()
            MyDb = Nothing
        End Try

    End Sub

#Region "Invio e-mail"

    ''' <summary>
    ''' Sends one message through the SMTP server and credentials from config, which are re-read on
    ''' every call. Returns True after SmtpClient.Send completes, or False after logging any
    ''' exception.
    ''' </summary>
    Private Function Email(ByVal strFrom As String, ByVal strTo As String, ByVal strOggetto As String, ByVal strMessaggio As String) As Boolean

        Dim strMailServer As String
        Dim strMailto As String
        Dim strMailfrom As String
        Dim strMailUser As String
        Dim strMailPass As String
        Dim strOutput As String
        Dim MyConfig As New Config
        Dim MyLogs As New LogApp
        Dim bDebug As Boolean = False

        MyConfig.Initialize("")
        bDebug = MyConfig.GetOptionBoolean("Debug")
        strMailServer = MyConfig.GetOption("MailServer").ToString
        strMailUser = MyConfig.GetOption("MailUser").ToString
        strMailPass = MyConfig.GetOption("MailPass").ToString
        strMailfrom = strFrom.ToString
        strMailto = strTo.ToString

        Try
            ' MailMessage throws on an empty or malformed address, which lands in the Catch and
            ' returns False.
            Dim MyMail As New MailMessage(strMailfrom, strMailto)
            MyMail.Subject = strOggetto
            MyMail.Body = strMessaggio
            Dim SMTP As New Net.Mail.SmtpClient(strMailServer)
            SMTP.Credentials = New System.Net.NetworkCredential(strMailUser, strMailPass)
            SMTP.Send(MyMail)

            If bDebug Then
                MyLogs.Log("Sendmail: messaggio inviato: " & strMessaggio)
            End If

            Return True

        Catch ex As Exception
            strOutput = ex.TargetSite.ToString & ": " & "ERRORE invio Mail " & ex.Message & " - " & ex.StackTrace
            MyLogs.Log(strOutput)
            System.Diagnostics.EventLog.WriteEntry("FilesAgent", strOutput, EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues a message from the configured MailFrom to MailTo. Returns True whenever no exception
    ''' occurs, including when the message is skipped as a duplicate or the insert affects no rows.
    ''' </summary>
    Public Shared Function Send(ByVal strOggetto As String, ByVal strMessaggio As String) As Boolean

        Dim strMailServer As String
        Dim strMailto As String
        Dim strMailfrom As String
        Dim strMailUser As String
        Dim strMailPass As String
        Dim strOutput As String
        Dim MyConfig As New Config
        Dim MyLogs As New LogApp
        Dim bDebug As Boolean = False
        Dim strSQL As String
        Dim MyDb As New DataBase("db1")

        Try

            MyConfig.Initialize("")
            bDebug = MyConfig.GetOptionBoolean("Debug")
            strMailServer = MyConfig.GetOption("MailServer").ToString
            strMailfrom = MyConfig.GetOption("MailFrom").ToString
            strMailto = MyConfig.GetOption("MailTo").ToString
            strMailUser = MyConfig.GetOption("MailUser").ToString
            strMailPass = MyConfig.GetOption("MailPass").ToString

            Dim strData As String
            Dim strDataOra As String

            strData = DataGiorno()
            strDataOra = DataOraGiorno()
            ' Apostrophes become backticks before the text is put in quotes. The duplicate check
            ' therefore compares the altered text, which is also what is stored.
            strMessaggio = DbSafe(strMessaggio)
            strOggetto = DbSafe(strOggetto)
            ' mail_date is compared as text. For a day D the range is "D000000" to "D235959",
            ' which covers every 14-digit timestamp written on that day.
            strSQL = "SELECT * FROM sendmail WHERE (mail_date >= '" & strData & "000000' AND mail_date <= '" & strData & "235959' ) "
            strSQL &= "AND mail_text = '" & strMessaggio & "' "

            ' A positive ExecuteScalar result counts as "already queued today". The match is on
            ' text only, so the same text queued earlier by Send or SendAdmin to any recipient
            ' also blocks this one.
            If MyDb.ExecuteScalar(strSQL) > 0 Then
                If bDebug Then
                    MyLogs.Log("Sendmail: messaggio già inserito oggi: " & strMessaggio)
                End If

            Else

                'Preparo i dati
                strSQL = "INSERT INTO sendmail ( mail_date, mail_from, mail_to, mail_subject, mail_text ) "
                strSQL &= "VALUES ('" & strDataOra & "','" & strMailfrom & "','" & strMailto & "','"
                ' mail_subject is stored, but Sending sends every grouped e-mail with a fixed
                ' subject and puts the stored subject in the body instead.
                strSQL &= strOggetto & "','" & strMessaggio & "' "
                strSQL &= ")"

                If bDebug Then
                    MyLogs.Log("Sendmail: Inserimento coda e-mail: strSQL=" & strSQL)
                End If

                ' A failed insert is only logged, and the function still returns True below.
                If MyDb.ExecuteNonQuery(strSQL) < 1 Then
                    'Errore inserimento
                    MyLogs.Log("Sendmail: Errore inserimento coda e-mail: strSQL=" & strSQL)
                End If
            End If

            MyDb.Close()
            MyDb = Nothing

            Return True

        Catch ex As Exception
            strOutput = ex.TargetSite.ToString & ": " & "ERRORE invio Mail " & ex.Message & " - " & ex.StackTrace
            MyLogs.Log(strOutput)
            System.Diagnostics.EventLog.WriteEntry("FilesAgent", strOutput, EventLogEntryType.Error)

            MyDb.Close()
            MyDb = Nothing

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Invio mail di errore all'admnistrator
    ''' </summary>
    ''' <param name="strOggetto">Oggetto dell'e-mail</param>
    ''' <param name="strMessaggio"> Testo del messaggio</param>
    ''' <returns>Call a true o false</returns>
    Public Shared Function SendAdmin(ByVal strOggetto As String, ByVal strMessaggio As String) As Boolean

        ' Same queueing and per-day duplicate rule as Send, but addressed to the MailToAdm option,
        ' with a built-in fallback address when that option is empty.
        Dim strMailServer As String
        Dim strMailto As String
        Dim strMailfrom As String
        Dim strMailUser As String
        Dim strMailPass As String
        Dim strOutput As String
        Dim MyConfig As New Config
        Dim MyLogs As New LogApp
        Dim bDebug As Boolean = False
        Dim strSQL As String
        Dim MyDb As New DataBase("db1")

        Try

            MyConfig.Initialize("")
            bDebug = MyConfig.GetOptionBoolean("Debug")
            strMailServer = MyConfig.GetOption("MailServer").ToString
            strMailfrom = MyConfig.GetOption("MailFrom").ToString
            strMailto = MyConfig.GetOption("MailToAdm").ToString

            'Se l'opzione del mailserver non è settata e defaulta, 
            'non è un adminstrator a settare questo parametro
            'Bypasso il mio messaggio a questo indirizzo
            If Len(strMailto) < 1 Then
                ' Used only when MailToAdm is empty.
                strMailto = "intranet.adm@mailhost.example"
            End If

            strMailUser = MyConfig.GetOption("MailUser").ToString
            strMailPass = MyConfig.GetOption("MailPass").ToString

            Dim strData As String
            Dim strDataOra As String

            strData = DataGiorno()
            strDataOra = DataOraGiorno()
            strMessaggio = DbSafe(strMessaggio)
            strOggetto = DbSafe(strOggetto)
            ' As in Send, the duplicate check ignores the recipient, so text already queued today
            ' through Send also suppresses this admin message.
            strSQL = "SELECT * FROM sendmail WHERE (mail_date >= '" & strData & "000000' AND mail_date <= '" & strData & "235959' ) "
            strSQL &= "AND mail_text = '" & strMessaggio & "' "

            If MyDb.ExecuteScalar(strSQL) > 0 Then
                If bDebug Then
                    MyLogs.Log("Sendmail: messaggio già inserito oggi: " & strMessaggio)
                End If

            Else

                'Preparo i dati
                strSQL = "INSERT INTO sendmail ( mail_date, mail_from, mail_to, mail_subject, mail_text ) "
                strSQL &= "VALUES ('" & strDataOra & "','" & strMailfrom & "','" & strMailto & "','"
                strSQL &= strOggetto & "','" & strMessaggio & "' "
                strSQL &= ")"

                If bDebug Then
                    MyLogs.Log("Sendmail: Inserimento coda e-mail: strSQL=" & strSQL)
                End If

                If MyDb.ExecuteNonQuery(strSQL) < 1 Then
                    'Errore inserimento
                    MyLogs.Log("Sendmail: Errore inserimento coda e-mail: strSQL=" & strSQL)
                End If
            End If

            MyDb.Close()
            MyDb = Nothing

            Return True

        Catch ex As Exception
            strOutput = ex.TargetSite.ToString & ": " & "ERRORE invio Mail " & ex.Message & " - " & ex.StackTrace
            MyLogs.Log(strOutput)
            System.Diagnostics.EventLog.WriteEntry("FilesAgent", strOutput, EventLogEntryType.Error)

            MyDb.Close()
            MyDb = Nothing

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Invio e-mail senza rispetto delle code
    ''' </summary>
    ''' <param name="strOggetto">Oggetto dell'e-mail</param>
    ''' <param name="strMessaggio">Contenuto dell'e-mail</param>
    ''' <returns>Vero o falso sul successo dell'invio</returns>
    Public Shared Function SendError(ByVal strOggetto As String, ByVal strMessaggio As String) As Boolean

        ' Sends at once through SMTP to the MailToError option, with no queue row and no duplicate
        ' check. Returns True on success, or False after logging the exception.
        Dim strMailServer As String
        Dim strMailto As String
        Dim strMailfrom As String
        Dim strMailUser As String
        Dim strMailPass As String
        Dim strOutput As String
        Dim MyConfig As New Config
        Dim MyLogs As New LogApp
        Dim bDebug As Boolean = False

        MyConfig.Initialize("")
        bDebug = MyConfig.GetOptionBoolean("Debug")
        strMailServer = MyConfig.GetOption("MailServer").ToString
        strMailfrom = MyConfig.GetOption("MailFrom").ToString
        strMailto = MyConfig.GetOption("MailToError").ToString
        strMailUser = MyConfig.GetOption("MailUser").ToString
        strMailPass = MyConfig.GetOption("MailPass").ToString
        ' DbSafe is applied even though the text never reaches the database, so apostrophes in the
        ' body arrive as backticks. The subject is left unchanged.
        strMessaggio = DbSafe(strMessaggio)

        Try

            Dim MyMail As New MailMessage(strMailfrom, strMailto)
            MyMail.Subject = strOggetto
            MyMail.Body = strMessaggio
            Dim SMTP As New Net.Mail.SmtpClient(strMailServer)
            SMTP.Credentials = New System.Net.NetworkCredential(strMailUser, strMailPass)
            SMTP.Send(MyMail)

            Return True

        Catch ex As Exception
            strOutput = ex.TargetSite.ToString & ": " & "ERRORE invio Mail " & ex.Message & " - " & ex.StackTrace
            MyLogs.Log(strOutput)
            System.Diagnostics.EventLog.WriteEntry("FilesAgent", strOutput, EventLogEntryType.Error)
            Return False
        End Try
    End Function

#End Region

End Class
