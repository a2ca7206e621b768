Imports System.IO
''' <summary>
''' Holds a single StreamWriter. Create must succeed before WriteLine or Close are called.
''' </summary>
Public Class FileTesto
    ' Classe per la manipolazione dei files di testo

    Dim w As StreamWriter
    Dim MyLogs As New LogApp
    Public Function Create(strNomeFileInf As String) As Boolean
        ' Creazione del file, ritorna false se esiste altrimenti lo crea
        ' e ritorna true
        If Not String.IsNullOrEmpty(strNomeFileInf) Then
            Try
                ' An existing file is opened for append and still returns True. False comes only
                ' from an empty name or a failed open.
                w = File.AppendText(strNomeFileInf)
            Catch ex As Exception
                Utility.ExceptionMager(ex, "")
                Return False
            End Try
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub WriteLine(strLineaTesto As String)
        ' Scrive la riga nel file precedentemente aperto
        Try
            w.WriteLine("{0}", strLineaTesto)
            ' Flushing after every line puts the text on disk even if Close is never reached.
            w.Flush()
        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
        End Try
    End Sub
    Public Sub Close()
        ' Chiude il file precedentemente aperto
        Try
            w.Close()
            w.Dispose()
        Catch ex As Exception
            Utility.ExceptionMager(ex, "")
        End Try
    End Sub

End Class
