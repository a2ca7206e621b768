' Holds one OLE DB connection whose connection string is the Db1 or Db2 option of the default
' config file, and opens and closes it with logging. The constructor resolves that string once
' into sConn and oConn. Open and Close keep connState in step with the connection, and set it to
' Broken when they catch an exception, so callers can test Status before use. Connection strings
' reach logs and mails only through SafeConnectionString, which strips the password keys.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class DbAccess
    ' DbAccess è un oggetto che permette di manipolare i dati di uno specifico Data Base 
    ' La stringa di connessione viene letta dal file Config (Db1 oppure Db2).
    Private sConn As String
    Private oConn As New OleDb.OleDbConnection
    ''' <summary>
    ''' Tracked state returned by Status. Open copies it from oConn after opening, Close sets it
    ''' back to Closed, and both set Broken when they catch an exception.
    ''' </summary>
    Private connState As ConnectionState
    Private oDbDataTable As System.Data.DataTable
    Private Log As New LogApp
    Private m_UltimoLotto As Integer
    Private MyConf As New Config
    Private MyLogs As New LogApp
    Private bDebug As Boolean = False
    Public Property Debug() As Boolean
        Get
            Return bDebug
        End Get
        Set(value As Boolean)
            bDebug = value
        End Set
    End Property
    ''' <summary>
    ''' Only "db1", in any case, selects the Db1 option; every other value selects Db2. The argument
    ''' is lower-cased for the log first, so Nothing throws here. The Debug option counts only when
    ''' its trimmed value reads "true" in any case.
    ''' </summary>
    Public Sub New(ByVal sConn As String)
        MyConf.Initialize("")
        bDebug = MyConf.GetOptionBoolean("Debug")
        MyLogs.Log("DataBase: NUOVA ISTANZA " + sConn.ToLower)
        If sConn.ToLower = "db1" Then
            Me.sConn = MyConf.GetOption("Db1")
        Else
            Me.sConn = MyConf.GetOption("Db2")
        End If
        oConn.ConnectionString = Me.sConn
        If connState = ConnectionState.Open Then
            Close()
            MyLogs.Log("DataBase: ATTENZIONE creazione nuova connessione su esistente ")
        End If
        connState = ConnectionState.Closed
    End Sub

    Public ReadOnly Property Connection() As String
        Get
            Return sConn
        End Get
    End Property
    Public ReadOnly Property Status() As ConnectionState
        Get
            Return connState
        End Get
    End Property

    ''' <summary>
    ''' DbConnectionStringBuilder parses sConn, and a string it cannot parse gives an empty result
    ''' instead of an exception. Its keys are case-insensitive, so "Server=h;PWD=s" keeps Server and
    ''' loses the password.
    ''' </summary>
    Private Function SafeConnectionString() As String
        ' Stringa di connessione senza password, per log e messaggi
        Dim builder As New System.Data.Common.DbConnectionStringBuilder
        Try
            builder.ConnectionString = sConn
        Catch ex As Exception
            Return ""
        End Try
        builder.Remove("Password")
        builder.Remove("Pwd")
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Decides on the live oConn.State: an open connection is left as it is and is only logged in
    ''' debug mode. Otherwise it opens the connection and mails an error through Sendmail when the
    ''' state after opening is still not Open. On an exception it leaves connState Broken.
    ''' </summary>
    Public Sub Open()
        ' Apertura della connessione al database
        Dim message As String
        If oConn.State = ConnectionState.Open Then
            If bDebug Then MyLogs.Log("DataBase: OpenDatabase status=" + oConn.State.ToString)
        Else
            MyLogs.Log("DataBase: OpenDatabase status=" + oConn.State.ToString)
            Try
                oConn.Open()
                connState = oConn.State
                If bDebug Then
                    MyLogs.Log("DataBase: OpenDatabase APERTA status=" + oConn.State.ToString + " connessione = " + SafeConnectionString() + " versione = " + oConn.ServerVersion)
                Else
                    MyLogs.Log("DataBase: OpenDatabase APERTA status=" + oConn.State.ToString)
                End If
                If oConn.State <> ConnectionState.Open Then
                    message = "DataBase: Apertura connessione DB non andata a buon fine. Riavviare DB Server. Status: " + oConn.State.ToString
                    MyLogs.Log(message)
                    Sendmail.SendError("DataBase: ERRORE CONNESSIONE DB", message)
                End If
            Catch ex As Exception
                Utility.ExceptionMager(ex, "OpenDatabase DataBase" + SafeConnectionString())
                connState = ConnectionState.Broken
            End Try
        End If
    End Sub

    Public Sub Close()
        ' Chiusura della connessione al database 
        Try
            ' The decision rests on the tracked connState, not on oConn.State. A successful close
            ' also disposes oConn, which clears its connection string; it is set again so that
            ' a later Open can reuse oConn.
            If (connState = ConnectionState.Open) Then
                oConn.Close()
                oConn.Dispose()
                oConn.ConnectionString = sConn
                connState = ConnectionState.Closed
                If bDebug Then MyLogs.Log("DataBase: CloseDatabase zenderogroup")
            Else
                If bDebug Then MyLogs.Log("DataBase: CloseDatabase conn. non aperta (" + connState.ToString + ") = " + SafeConnectionString())
            End If
        Catch ex As Exception
            connState = ConnectionState.Broken
            Utility.ExceptionMager(ex, "Close DataBase")
        End Try
    End Sub

End Class
