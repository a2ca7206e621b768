' Shared helpers for the mail queue and the rest of the program: environment and host queries,
' character filters for paths, file names and free text, and date formatting. The date helpers
' write and read the compact 14-digit YYYYMMDDhhmmss form that Sendmail stores in mail_date and
' mail_send, plus a few display formats. Most helpers catch their own exceptions and pass them to
' ExceptionMager, which logs the exception and pauses three seconds before the helper returns an
' empty or False result.
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading.Thread
Imports System.Timers
Imports System.Environment
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Net
Imports System.Net.Sockets

Public Class Utility

    ''' <summary>
    ''' Returns "64" when the ProgramW6432 environment variable is set to a value longer than one
    ''' character, otherwise "32".
    ''' </summary>
    Public Shared Function GetBitCPU() As String
        Try
            ' When the variable is absent, GetEnvironmentVariable returns Nothing, ToString
            ' throws, and the Catch returns "32".
            If Environment.GetEnvironmentVariable("ProgramW6432").ToString.Length > 1 Then
                Return "64"
            Else
                Return "32"
            End If
        Catch ex As Exception
            'Per versioni di windows NT o XP non c'è l'array ProgramFiles(x86)
            Return "32"
        End Try
    End Function

    ''' <summary>
    '''     Return Machine name 
    ''' </summary>
    ''' <returns>Machine name.</returns>
    Public Shared ReadOnly Property GetMachineName() As String
        Get
            Return System.Environment.MachineName.ToString
        End Get

    End Property

    ''' <summary>
    ''' Indirizzo IP server 
    ''' </summary>
    Public Shared ReadOnly Property GetIPAddress() As String
        Get
            ' Each read performs a fresh DNS lookup through IPAddress.
            Return IPAddress()
        End Get
    End Property

    Public Shared Function IPAddress() As String
        Try
            Dim strIP As String
            Dim MyRisult As System.Net.IPHostEntry
            Dim MyIP As System.Net.IPAddress
            MyRisult = Dns.GetHostEntry(Dns.GetHostName)
            ' Takes the first address that DNS lists for the local host, whatever its address
            ' family.
            MyIP = New System.Net.IPAddress(MyRisult.AddressList(0).GetAddressBytes)
            strIP = MyIP.ToString
            MyRisult = Nothing
            Return strIP

        Catch ex As Exception
            ' ExceptionMager sleeps three seconds, so a failed lookup takes at least that long
            ' before returning "".
            Utility.ExceptionMager(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uppercases the path, keeps ASCII digits, A–Z, ".", "\" and ":", turns every other character
    ''' into "_", then lowercases the result. For example, "a b.txt" becomes "a_b.txt".
    ''' </summary>
    Public Shared Function NormFilePath(ByVal strFilePath As String) As String
        Dim strNorm As String = ""
        Dim intAsc As Integer = 0
        Dim i As Integer
        Dim strChar As String

        strFilePath = UCase(strFilePath)

        'Normalizzazione della path annullando i caratteri non alfanumerici + alcuni caratteri speciali
        For i = 1 To strFilePath.Length
            strChar = Mid(strFilePath, i, 1)
            intAsc = Asc(Mid(strFilePath, i, 1))

            If (intAsc > 47 And intAsc < 58) Or (intAsc > 64 And intAsc < 91) Or strChar = "." Or strChar = "\" Or strChar = ":" Then
                strNorm = strNorm & strChar
            Else
                strNorm = strNorm & "_"
            End If
        Next

        ' Each Replace makes a single left-to-right pass, so "___" becomes "__", not "_".
        strNorm = strNorm.Replace("..", ".")
        strNorm = strNorm.Replace("\\", "\")
        strNorm = strNorm.Replace("  ", " ")
        strNorm = strNorm.Replace("__", "_")

        Return strNorm.ToLower
    End Function

    ''' <summary>
    ''' Keeps only the file name, maps everything except ASCII digits and A–Z to "_", and reattaches
    ''' the original extension without filtering it. "C:\dir\My File.TXT" becomes "my_file.txt".
    ''' </summary>
    Public Shared Function NormFileName(ByVal strFile As String) As String
        'Versione più restrittiva del precedente
        Dim strNorm As String = ""
        Dim strExt As String
        Dim intAsc As Integer = 0
        Dim i As Integer
        Dim strChar As String

        'Appiattisco ed estraggo solo il nome file senza path
        strFile = UCase(strFile)
        strFile = strFile.Replace("..", ".")
        strFile = strFile.Replace("  ", " ")
        ' The extension is taken before the name is filtered, so its dot and characters survive
        ' unchanged apart from case.
        strExt = Path.GetExtension(strFile)
        strFile = Path.GetFileNameWithoutExtension(strFile)

        'Normalizzazione della path annullando i caratteri non alfanumerici + alcuni caratteri speciali
        For i = 1 To strFile.Length
            strChar = Mid(strFile, i, 1)
            intAsc = Asc(Mid(strFile, i, 1))

            If (intAsc > 47 And intAsc < 58) Or (intAsc > 64 And intAsc < 91) Then
                strNorm = strNorm & strChar
            Else
                strNorm = strNorm & "_"
            End If
        Next

        ' Single pass, so three underscores in a row shrink to two.
        strNorm = strNorm.Replace("__", "_")
        strNorm = strNorm & strExt

        Return strNorm.ToLower

    End Function

    ''' <summary>
    ''' Returns the owner from the file's access control list as an NT account name, or "" after
    ''' ExceptionMager's pause when the file or its ACL cannot be read.
    ''' </summary>
    Public Shared Function GetFileOwner(ByVal strFile As String) As String
        'Ottiene il proprietario del file
        Dim MyAcl As FileSecurity
        Dim MyAccount As IdentityReference

        Try
            MyAcl = File.GetAccessControl(strFile)
            MyAccount = MyAcl.GetOwner(GetType(NTAccount))
            Return MyAccount.ToString

        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Instance method, unlike the rest of the class, so callers need a Utility object.
    ''' File.GetAttributes throws for a missing file, and nothing here catches that.
    ''' </summary>
    Public Function IsFileCompressed(ByVal strFile As String) As Boolean
        'API Windows funziona solo in ambienti NTFS
        Dim MyAttributes As FileAttributes = File.GetAttributes(strFile)

        ' Masks the Compressed bit out of the attribute flags.
        If (MyAttributes And FileAttributes.Compressed) = FileAttributes.Compressed Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only for a non-empty string made entirely of ASCII digits 0–9. Signs, spaces, decimal
    ''' points and separators all give False, so "-1" and "1.5" are rejected.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal strNum As String) As Boolean
        'Controllo tipo numerico
        Dim i As Integer
        Dim strChar As String

        Try
            If String.IsNullOrEmpty(strNum) Then
                Return False
            End If

            If strNum.Length < 1 Then
                Return False
            End If

            For i = 0 To strNum.Length - 1
                strChar = strNum.Substring(i, 1)

                If Asc(strChar) < 48 Or Asc(strChar) > 57 Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops, rather than replaces, every character that is not an ASCII digit or letter. "a-b 1"
    ''' becomes "ab1", and null or empty input gives "".
    ''' </summary>
    Public Shared Function NormalizzaAlfanumerici(ByVal strNorm As String) As String
        'Eliminazione di tutti i caratteri che non siano numeri o lettere dalla stringa
        Dim strChar As String
        Dim strOut As String = ""
        Dim i As Integer

        Try
            If String.IsNullOrEmpty(strNorm) Then
                Return ""
            End If

            For i = 0 To strNorm.Length - 1
                strChar = strNorm.Substring(i, 1)

                If Asc(strChar) >= 48 And Asc(strChar) <= 57 Then
                    strOut = strOut & strChar
                End If
                If Asc(strChar) >= 65 And Asc(strChar) <= 90 Then
                    strOut = strOut & strChar
                End If
                If Asc(strChar) >= 97 And Asc(strChar) <= 122 Then
                    strOut = strOut & strChar
                End If
            Next

            Return strOut
        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keeps only characters whose code is above 32, which drops spaces as well as control
    ''' characters. "a b" followed by a tab becomes "ab".
    ''' </summary>
    Public Shared Function NormalizzaStringa(ByVal strNorm As String) As String
        'Eliminazione dei caratteri non stampabili
        Dim strChar As String
        Dim strOut As String = ""
        Dim i As Integer

        Try
            If String.IsNullOrEmpty(strNorm) Then
                Return ""
            End If

            For i = 0 To strNorm.Length - 1
                strChar = strNorm.Substring(i, 1)

                If Asc(strChar) > 32 Then
                    strOut = strOut & strChar
                End If
            Next

            Return strOut
        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
            Return ""
        End Try
    End Function

#Region "Gestione delle date"

    ''' <summary>
    ''' Sostituisce gli apici della stringa per l'uso nelle query
    ''' </summary>
    Public Shared Function DbSafe(ByVal str As String) As String

        'Normalizzazione della query verso il database
        str = str.Replace("'", "`")
        ' The input must not be Nothing, since Replace on it throws and nothing here catches that.
        Return str
    End Function

    ''' <summary>
    ''' Ritorna la data giorno nel formato AAAAMMGG
    ''' </summary>
    Public Shared Function DataGiorno() As String
        ' Now is read once, so the year, month and day all come from the same instant. Local time,
        ' eight digits.
        Dim dataOra As DateTime = Date.Now
        Dim strOutput As String = dataOra.Year.ToString.PadLeft(4, "0")
        strOutput &= dataOra.Month.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Day.ToString.PadLeft(2, "0")

        Return strOutput

    End Function

    ''' <summary>
    ''' Ritorna la data giorno nel fornato AAAAMMGGHHMMSS
    ''' </summary>
    Public Shared Function DataOraGiorno() As String

        ' Reads Now once and builds 14 digits with a 24-hour clock. Sendmail relies on this width
        ' for its per-day range and for FormatDataOra.
        Dim dataOra As DateTime = Date.Now
        Dim strOutput As String = dataOra.Year.ToString.PadLeft(4, "0")
        strOutput &= dataOra.Month.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Day.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Hour.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Minute.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Second.ToString.PadLeft(2, "0")

        Return strOutput

    End Function

    ''' <summary>
    ''' Rearranges compact YYYYMMDDhhmmss into "DD-MM-YYYY hh:mm:ss" by fixed offsets. Input shorter
    ''' than 14 characters throws ArgumentOutOfRangeException, which is not caught here.
    ''' </summary>
    Public Shared Function FormatDataOra(ByVal DataOra As String) As String
        'Restituisce una stringa nel formato dd-mm-aaaa hh:mm:ss dalla data ora nel formato compatto AAAAMMGGHHMMSS
        Dim strData As String

        strData = DataOra.Substring(6, 2) & "-"
        strData &= DataOra.Substring(4, 2) & "-"
        strData &= DataOra.Substring(0, 4) & " "
        strData &= DataOra.Substring(8, 2) & ":"
        strData &= DataOra.Substring(10, 2) & ":"
        strData &= DataOra.Substring(12, 2)

        Return strData

    End Function

    ''' <summary>
    ''' Data ISO 8601:2004
    ''' </summary>
    ''' <param name="dataOra">Originale convertito in stringa compatta AaaaMmGgHhMmSs</param>
    Public Shared Function DataIso(ByVal dataOra As DateTime) As String
        'Data ISO 8601:2004
        Dim strOutput As String = dataOra.Year.ToString.PadLeft(4, "0")
        ' Same 14-digit compact form as DataOraGiorno, but for any given DateTime.
        strOutput &= dataOra.Month.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Day.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Hour.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Minute.ToString.PadLeft(2, "0")
        strOutput &= dataOra.Second.ToString.PadLeft(2, "0")

        Return strOutput

    End Function

    ''' <summary>
    ''' Formats a DateTime as "YYYY-MM-DD hh:mm:ss", the same layout as DataDbZero.
    ''' </summary>
    Public Shared Function DataDb(ByVal dataOra As DateTime) As String
        'Data ISO 8601:2004
        Dim strOutput As String = dataOra.Year.ToString.PadLeft(4, "0")

        strOutput &= "-"
        strOutput &= dataOra.Month.ToString.PadLeft(2, "0")
        strOutput &= "-"
        strOutput &= dataOra.Day.ToString.PadLeft(2, "0")
        strOutput &= " "
        strOutput &= dataOra.Hour.ToString.PadLeft(2, "0")
        strOutput &= ":"
        strOutput &= dataOra.Minute.ToString.PadLeft(2, "0")
        strOutput &= ":"
        strOutput &= dataOra.Second.ToString.PadLeft(2, "0")

        Return strOutput

    End Function

    ''' <summary>
    ''' Returns "DD/MM/YYYY" from the first eight characters of a compact date, or "" when fewer
    ''' than eight are given. Extra characters are ignored.
    ''' </summary>
    Public Shared Function ConvIso2Data(ByVal strDataIso As String) As String
        Dim strOut As String = ""
        Dim strData As String

        If Len(strDataIso) >= 8 Then
            strData = Left(strDataIso, 8)
            'Gg/Mm/Aaaa
            strOut = strOut & Right(strData, 2)
            strOut = strOut & "/"
            strOut = strOut & Mid(strData, 5, 2)
            strOut = strOut & "/"
            strOut = strOut & Left(strData, 4)
        End If
        Return strOut

    End Function

    Public Shared Function ConvIso2DataOra(ByVal strDataIso As String) As String
        Dim strOut As String = ""
        Dim strData As String

        ' Needs at least 14 characters, otherwise returns "". The output is "DD/MM/YYYY hh:mm:ss".
        If Len(strDataIso) >= 14 Then
            strData = Left(strDataIso, 14)
            'Gg/Mm/Aaaa Hh:Nn:Ss
            strOut = strOut & Mid(strData, 7, 2)
            strOut = strOut & "/"
            strOut = strOut & Mid(strData, 5, 2)
            strOut = strOut & "/"
            strOut = strOut & Left(strData, 4)
            strOut = strOut & " "
            strOut = strOut & Mid(strData, 9, 2)
            strOut = strOut & ":"
            strOut = strOut & Mid(strData, 11, 2)
            strOut = strOut & ":"
            strOut = strOut & Mid(strData, 13, 2)
        End If

        Return strOut

    End Function

    Public Shared Function DataDbZero() As String
        'Restituisce la data zero nel formato yyyy-mm-dd hh:nn:ss
        Return "0000-00-00 00:00:00"
    End Function

#End Region

#Region "Gestione errori"

    ''' <summary>
    ''' Writes the note, message and stack trace through LogApp.LocalLog, prefixed with the method
    ''' that threw, then blocks the calling thread for three seconds. Always returns True.
    ''' </summary>
    Public Shared Function ExceptionMager(ByVal ex As System.Exception, ByVal strNote As String) As Boolean

        Dim strOutput As String
        Dim strSourceEvent As String

        'Compilo e scrivo la stringa
        strOutput = "ECCEZIONE " & strNote & " -- Error=" & ex.Message & " " & ex.StackTrace
        ' Assumes ex.TargetSite is set; it is read without a null check.
        LogApp.LocalLog(ex.TargetSite.ToString & ": " & strOutput)
        strSourceEvent = ex.Message

        If strSourceEvent.Length > 30 Then
            strSourceEvent = ex.Message.Substring(1, 30)
        End If

        ' Every caller pays this three-second pause on each handled exception.
        System.Threading.Thread.Sleep(3000)
        Return True

    End Function

#End Region

End Class
