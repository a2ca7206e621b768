' Runs SQL text against a MySQL server chosen through the Db1 or Db2 config option, over one
' MySqlConnection held for the object's life. ExecuteNonQuery, ExecuteScalar, ExecuteReader and
' FillTable each call Open first and refuse to run when connState is not Open. Each catches
' exceptions raised while opening or running. It turns a failure into a log entry, a mail or an
' ExceptionMager call, plus a sentinel return value.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class DataBase
    ' DataBase è un oggetto che permette di manipolare i dati di uno specifico Data Base 
    ' definito dalla stringa di connessione impostata in fase di funzionamento
    ' Va definita la configurazione dei 2 dataBase DB1 e DB2 nel file Config. DB1 viene 
    ' utilizzato in lettura mentre il DB2 in scrittura.
    '
    Private Const EventoRicezioneFile As String = "01"
    Private Const EventoFileElaborabile As String = "03"
    Private Const nInizioNuovaNumerazioneLotti As Integer = 99800
    Private Const nBaseNuovaNumerazioneLotti As Integer = 10000
    Private m_DB_CONNECTION_STRING As String
    Private m_conn As New MySqlConnection
    ''' <summary>
    ''' State tested by every query method. It is set from m_conn after Open, back to Closed by
    ''' Close, and to Broken when Open or Close catches an exception.
    ''' </summary>
    Private connState As ConnectionState
    Private m_DbDataTable As System.Data.DataTable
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
    ''' Only "db1", in any case, selects the Db1 option; any other value, such as "DB2" or "x",
    ''' selects Db2. Nothing as the argument throws at the log call. Opening is deferred to the
    ''' first query.
    ''' </summary>
    Public Sub New(ByVal sConn As String)
        MyConf.Initialize("")
        bDebug = MyConf.GetOptionBoolean("Debug")
        MyLogs.Log("DataBase: NUOVA ISTANZA " + sConn.ToLower)
        If sConn.ToLower = "db1" Then
            m_DB_CONNECTION_STRING = MyConf.GetOption("Db1")
        Else
            m_DB_CONNECTION_STRING = MyConf.GetOption("Db2")
        End If
        m_conn.ConnectionString = m_DB_CONNECTION_STRING

        If connState = ConnectionState.Open Then
            Close()
            MyLogs.Log("DataBase: ATTENZIONE creazione nuova connessione su esistente ")
        End If
        connState = ConnectionState.Closed
    End Sub

    Public ReadOnly Property Connection() As String
        Get
            Return m_DB_CONNECTION_STRING
        End Get
    End Property
    Public ReadOnly Property Status() As ConnectionState
        Get
            Return connState
        End Get
    End Property

    ''' <summary>
    ''' Parses the configured string and drops the Password and Pwd keys, so logs and mails carry
    ''' the string without them. A string that cannot be parsed yields an empty string rather than
    ''' an exception.
    ''' </summary>
    Private Function SafeConnectionString() As String
        ' Stringa di connessione senza password, per log e messaggi
        Dim builder As New System.Data.Common.DbConnectionStringBuilder
        Try
            builder.ConnectionString = m_DB_CONNECTION_STRING
        Catch ex As Exception
            Return ""
        End Try
        builder.Remove("Password")
        builder.Remove("Pwd")
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Skips opening when m_conn already reports Open, which lets every query method call it each
    ''' time. Otherwise the state after m_conn.Open is copied to connState, and a state other than
    ''' Open is logged and mailed. An exception is handed to ExceptionMager and leaves connState
    ''' Broken, which the callers then refuse.
    ''' </summary>
    Public Sub Open()
        ' Apertura della connessione al database
        Dim message As String
        If m_conn.State = ConnectionState.Open Then
            If bDebug Then MyLogs.Log("DataBase: OpenDatabase status=" + m_conn.State.ToString)
        Else
            MyLogs.Log("DataBase: OpenDatabase status=" + m_conn.State.ToString)
            Try
                m_conn.Open()
                connState = m_conn.State
                If bDebug Then
                    MyLogs.Log("DataBase: OpenDatabase APERTA status=" + m_conn.State.ToString + " connessione = " + SafeConnectionString() + " versione = " + m_conn.ServerVersion)
                Else
                    MyLogs.Log("DataBase: OpenDatabase APERTA status=" + m_conn.State.ToString)
                End If
                If m_conn.State <> ConnectionState.Open Then
                    message = "DataBase: Apertura connessione DB non andata a buon fine. Riavviare DB Server. Status: " + m_conn.State.ToString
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
            ' Acts only when connState is Open. Calling Close twice, or after a failed Open has
            ' left connState Broken, just logs in debug mode.
            If (connState = ConnectionState.Open) Then
                m_conn.Close()
                m_conn.Dispose()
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
    ''' <summary>
    ''' Returns the rows affected by the statement, for example 3 for an UPDATE that changes three
    ''' rows. It returns -1 when the connection could not be opened. It returns 0 when opening or
    ''' running throws, because the result is preset to 0 and the catch does not change it.
    ''' </summary>
    Public Function ExecuteNonQuery(strSql As String) As Integer
        ' Eseguo un comando DML che non restituisce valori. 
        Dim m_cmd As MySqlCommand
        Dim rowsAffected As Integer
        ExecuteNonQuery = 0
        If bDebug Then MyLogs.Log("DataBase/ExecuteNonQuery: ExecuteNonQuery Sql=" + strSql)
        Try
            Open()
            If connState <> ConnectionState.Open Then
                Dim message As String = "DataBase/ExecuteNonQuery: ERRORE CONNESSIONE "
                MyLogs.Log(message)
                Sendmail.SendError(message, message + " " + SafeConnectionString())
                ExecuteNonQuery = -1
                Exit Function
            End If
            m_cmd = New MySqlCommand(strSql, m_conn)
            rowsAffected = m_cmd.ExecuteNonQuery()
            m_cmd.Dispose()
            m_cmd = Nothing
            If bDebug Then MyLogs.Log("DataBase/ExecuteNonQuery: " + strSql + " rowCount=" + rowsAffected.ToString)
            ExecuteNonQuery = rowsAffected
        Catch ex As Exception
            Utility.ExceptionMager(ex, strSql)
        End Try
    End Function
    ''' <summary>
    ''' CInt converts the first column of the first row, so a SELECT COUNT(*) that yields 12 returns
    ''' 12. Any exception, including one from CInt on a value it cannot convert, returns -1, the
    ''' same value as a failed connection.
    ''' </summary>
    Public Function ExecuteScalar(strSql As String) As Integer
        ' Eseguo un comando DML che restituisce un valore
        If bDebug Then MyLogs.Log("DataBase: ExecuteScalar Sql=" + strSql)
        Try
            Open()
            If connState <> ConnectionState.Open Then
                Dim message As String = "DataBase/ExecuteScalar: ERRORE CONNESSIONE "
                MyLogs.Log(message)
                Sendmail.SendError(message, message + " " + SafeConnectionString())
                Return -1
            End If
            Dim cmd As New MySqlCommand(strSql, m_conn)
            Dim retcode As Integer = CInt(cmd.ExecuteScalar)
            cmd.Dispose()
            cmd = Nothing
            If bDebug Then MyLogs.Log("DataBase/ExecuteScalar: Rk = " + retcode.ToString)
            Return retcode
        Catch ex As Exception
            Utility.ExceptionMager(ex, strSql)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reports only whether the query produced at least one row. The reader is closed before
    ''' returning, so no data leaves the method. A failed connection and an exception both give
    ''' False, the same as an empty result.
    ''' </summary>
    Public Function ExecuteReader(strSql As String) As Boolean
        ' Eseguo un comando DML che restituisce un valore 
        Dim m_cmd As MySqlCommand
        Dim m_dataReader As MySqlDataReader
        ExecuteReader = False
        If bDebug Then MyLogs.Log("DataBase: ExecuteReader Sql=" + strSql)
        Try
            Open()
            If connState <> ConnectionState.Open Then
                Dim message As String = "DataBase/ExecuteReader: ERRORE CONNESSIONE "
                MyLogs.Log(message)
                Sendmail.SendError(message, message + " " + SafeConnectionString())
                Return False
            End If
            m_cmd = New MySqlCommand(strSql, m_conn)
            m_dataReader = m_cmd.ExecuteReader
            m_cmd.Dispose()
            m_cmd = Nothing
            ExecuteReader = m_dataReader.HasRows
            If bDebug Then MyLogs.Log("DataBase/ExecuteReader: Rk = " & m_dataReader.RecordsAffected)
            m_dataReader.Close()
            m_dataReader = Nothing
        Catch ex As Exception
            Utility.ExceptionMager(ex, strSql)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the whole result set of the SELECT into a DataTable through MySqlDataAdapter.Fill, on
    ''' the connection already opened by Open. A failed connection or any exception returns a new
    ''' empty DataTable, so an empty table can mean either no rows or a failure. Only the log and
    ''' the mail tell the two apart.
    ''' </summary>
    Public Function FillTable(strSQL As String) As DataTable
        '   Aprendo la connessione al DB ed eseguo la select.
        '   Sintassi:   FillTable(select cols from table where cond ...)

        If bDebug Then MyLogs.Log("DataBase: FillTable Sql=" + strSQL)
        Try
            Dim dt As New DataTable
            Open()
            If connState <> ConnectionState.Open Then
                Dim message As String = "DataBase/FillTable: ERRORE CONNESSIONE "
                MyLogs.Log(message)
                Sendmail.SendError(message, message + " " + SafeConnectionString())
                Return New DataTable
            End If
            Dim dataadapter As New MySqlDataAdapter(strSQL, m_conn)
            dataadapter.Fill(dt)
            FillTable = dt
            If bDebug Then MyLogs.Log("DataBase: FillTable  Rk = " & dt.Rows.Count)
            dataadapter.Dispose()
            dataadapter = Nothing
            dt.Dispose()
            dt = Nothing
        Catch ex As Exception
            Utility.ExceptionMager(ex, strSQL)
            Return New DataTable
        End Try
    End Function
End Class
