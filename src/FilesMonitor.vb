' Blocks the calling thread until a given file can be opened for writing, polling it every six
' seconds. The caller passes the path to the constructor or the File property, calls Monitor, then
' reads Result. Result is True when the file opened for writing. It is False when the file
' vanished or the attempts ran out, and each of those failures is logged and mailed to the admin.
Imports System.io
Imports System.Threading

Public Class FilesMonitor
    ' Classe che permette di attendere che un file sia liberamente disponibile
    ' in scrittura accessibile in esclusiva
    Private strFilePath As String
    Private MyLogs As New LogApp
    Private bDebug As Boolean = False
    Private bResult As Boolean = False

    Public Property Debug() As Boolean
        Get
            Return bDebug
        End Get
        Set(value As Boolean)
            bDebug = value
        End Set
    End Property
    Public Property Result() As Boolean
        Get
            Return bResult
        End Get
        Set(value As Boolean)
            bResult = value
        End Set
    End Property
    Public Sub New(ByVal strFileFullPath As String)
        MyLogs.Log("FilesMonitor New " + strFileFullPath)
        strFilePath = strFileFullPath
    End Sub

    Public Property File() As String
        Get
            Return strFilePath
        End Get
        Set(ByVal Value As String)
            strFilePath = Value
        End Set
    End Property


    Public Sub Monitor()
        Dim infoFile As FileInfo
        Dim nameFile As String
        Dim sMes As String
        Dim stream As FileStream
        Dim nCount As Integer
        Dim maxCount As Integer
        Dim nWait As Integer

        infoFile = My.Computer.FileSystem.GetFileInfo(strFilePath)
        nameFile = infoFile.Name
        ' nWait is in milliseconds and the sleep comes before each test, so the first test runs
        ' six seconds after the call. Giving up happens on pass 501, after 500 tests and 501
        ' sleeps, and the message then reports 6000 × 501 / 1000 = 3006 seconds.
        nWait = 6000
        Do
            Thread.Sleep(nWait)
            nCount = nCount + 1
            ' La variabile maxCount indica le ripetizioni che seguono al test controllo disponiblita in scrittura 
            ' prime di uscire da controllo. 
            maxCount = 500
            If nCount > maxCount Then
                sMes = "FilesMonitor fine cicli FILE " + strFilePath + " trascorsi " + (nWait * nCount / 1000).ToString
                MyLogs.Log(sMes)
                Sendmail.SendAdmin("ERRORE FilesMonitor file " + nameFile, sMes)
                bResult = False
                Return
            End If
            ' Any exception in a test, such as OpenWrite failing while another process holds the
            ' file, is only reported through ExceptionMager, and the loop retries after the next
            ' sleep.
            Try
                If System.IO.File.Exists(strFilePath) Then
                    ' SetAttributes replaces all attributes with Archive, which also clears
                    ' ReadOnly before the write test.
                    System.IO.File.SetAttributes(strFilePath, FileAttributes.Archive)
                    stream = System.IO.File.OpenWrite(strFilePath)
                    If stream.CanWrite Then
                        MyLogs.Log("FilesMonitor FILE " + strFilePath + " Scrivibile")
                        stream.Dispose()
                        bResult = True
                        Return
                    Else
                        stream.Dispose()
                    End If
                Else
                    sMes = "FilesMonitor: Errore il file in attesa è stato eliminato: " + strFilePath + " - n. test: " + nCount.ToString
                    MyLogs.Log(sMes)
                    Sendmail.SendAdmin("ERRORE FilesMonitor file " + nameFile, sMes)
                    bResult = False
                    Return
                End If
            Catch ex As Exception
                Utility.ExceptionMager(ex, strFilePath)
            End Try
        Loop
    End Sub

End Class
