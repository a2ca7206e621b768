Imports System.IO
Imports System.Threading

''' <summary>
''' The log path is fixed in the constructor. Each Log call opens the file, appends one line and
''' closes it again.
''' </summary>
Public Class LogApp
    ' Classe per la gestione della rotazione del file di log. Mantiene il log fino 
    ' ad una certa dimensione (5MB) il file quindi viene ruotato rinominado il file
    ' aggiungendo al nome data e ora della rotazione

    Private strLog As String
    Private bDebug As Boolean = False

    Public Sub New()
        Dim MyConf As New Config
        Dim directory As DirectoryInfo
        MyConf.Initialize("")
        strLog = MyConf.GetOption("Log")
        ' A Log option with an extension is treated as a file path. Only its folder is kept, and
        ' the file name becomes the assembly name plus ".log", so D:\logs\x.txt becomes
        ' D:\logs\<AssemblyName>.log.
        If strLog.Length < 1 Then
            strLog = My.Application.Info.DirectoryPath.ToString
        End If

        Dim fileInf As New FileInfo(strLog)
        If fileInf.Extension.Length > 0 Then
            directory = fileInf.Directory
        Else
            directory = My.Computer.FileSystem.GetDirectoryInfo(strLog)
        End If

        ' The folder is created here so that the first write cannot fail on a missing directory.
        If Not directory.Exists Then directory.Create()
        strLog = directory.FullName.ToString
        If Not (strLog.EndsWith("\")) Then strLog = strLog + "\"
        strLog = strLog + My.Application.Info.AssemblyName + ".log"
        bDebug = MyConf.GetOptionBoolean("Debug")

    End Sub
    Public Property Debug() As Boolean
        Get
            Return bDebug
        End Get
        Set(value As Boolean)
            bDebug = value
        End Set
    End Property

    Public Sub Log(ByVal logMessage As String)
        Dim m_logfilebackup As String
        Dim smgerror As String
        Dim sDate As String
        Dim sDateFile As String
        Dim size As Double
        Dim m_FileStream As FileStream
        Dim counter As Integer = 0

        sDate = Format(Now(), "yyyy-MM-dd HH:mm:ss")
        sDateFile = Format(Now(), "yyyyMMddHHmmss")
        ' determino se il file esiste o meno, se non esiste lo creo direttamente.
        If Not File.Exists(strLog.ToString) Then
            Try
                Dim w As StreamWriter = File.AppendText(strLog.ToString)
                w.WriteLine("{0}|{1}", sDate, "")
                w.Flush()
                w.Close()
            Catch ex As Exception
                smgerror = "Log Files " + strLog.ToString + " " + logMessage
                If smgerror.Length > 32000 Then
                    smgerror = smgerror.Substring(1, 32000)
                End If
                ' in caso di errore su file log, segnalato via EventLog.Wrile
                EventLog.WriteEntry("FilesAgent", smgerror, EventLogEntryType.Information)
                Utility.ExceptionMager(ex, smgerror)
                Exit Sub
            End Try
        End If

        Try
            ' If the size cannot be read, it stays 0 and rotation is skipped for this call.
            m_FileStream = File.OpenRead(strLog.ToString)
            size = m_FileStream.Length
            m_FileStream.Dispose()
        Catch ex As Exception
            Thread.Sleep(10)
        End Try

        Try
            ' Above 5,000,000 bytes the file is renamed with a yyyyMMddHHmmss_ prefix, and the
            ' next append starts a fresh file.
            If (size > 5000000) Then
                Thread.Sleep(10)
                m_logfilebackup = Path.GetDirectoryName(strLog.ToString)
                m_logfilebackup = m_logfilebackup + Path.DirectorySeparatorChar.ToString + sDateFile.ToString
                m_logfilebackup = m_logfilebackup + "_" + Path.GetFileName(strLog.ToString)
                File.Move(strLog.ToString, m_logfilebackup)
            End If
        Catch ex As Exception
            smgerror = "Log Files " + strLog.ToString + " " + logMessage
            If smgerror.Length > 32000 Then
                smgerror = smgerror.Substring(1, 32000)
            End If
            ' in caso di errore su file log, segnalato via EventLog.Wrile
            EventLog.WriteEntry("FilesAgent", smgerror, EventLogEntryType.Information)
            Utility.ExceptionMager(ex, smgerror)
            Thread.Sleep(10)
        End Try

        ' Up to 100 append attempts are made 10 ms apart, about one second in total, to ride out a
        ' short lock by another writer.
        Do
            counter = counter + 1
            Try
                Dim w As StreamWriter = File.AppendText(strLog.ToString)
                w.WriteLine("{0}|{1}", sDate, logMessage)
                w.Flush()
                w.Close()
                Exit Sub
            Catch ex As Exception
                Thread.Sleep(10)
                smgerror = ex.Message
            End Try
            ' After 100 failures the message goes to the console. Only where a user is at the
            ' console does ReadKey block the calling thread until a key is pressed.
            If counter > 99 Then
                Console.WriteLine(logMessage)
                Console.WriteLine(smgerror)
                If Environment.UserInteractive AndAlso Not Console.IsInputRedirected Then Console.ReadKey()
                Exit Sub
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Each call builds a new LogApp, which reads the configuration file again.
    ''' </summary>
    Public Shared Sub LocalLog(ByVal localMessage As String)
        Dim classeLog As New LogApp
        classeLog.Log(localMessage)
    End Sub

    ''' <summary>
    ''' Prints every line and then closes the reader, so the caller cannot reuse it.
    ''' </summary>
    Public Sub DumpLog(ByVal r As StreamReader)
        Dim line As String
        line = r.ReadLine
        Do While Not line Is Nothing
            Console.WriteLine(line)
            line = r.ReadLine
        Loop
        r.Close()
    End Sub
    Public Function LogFile() As String
        Return strLog.ToString
    End Function
End Class
