Imports System.IO
Imports System.Data
Imports System.Net.Mail

''' <summary>
''' Options live in a DataSet table named ConfigValue, one row per option. Each row holds a name and
''' a value. Nothing reaches disk until Store is called.
''' </summary>
Public Class Config

    ' Classe per gestione del fil acntente la configurazione del parametri di sistema,
    ' database, direcotry files input, cartella di log ecc.
    Dim DSoptions As DataSet
    Dim mConfigFileName As String
    Public ReadOnly Property ConfigFileName() As String
        Get
            Return mConfigFileName
        End Get
    End Property
    Public Sub Initialize(ConfigFile As String)
        ' Imposta le sezione dell'oggetto accesso ai database con particolare riferimento
        '   alle stringe di connessione e provider.
        If String.IsNullOrEmpty(ConfigFile) Then
            ' A null or empty argument selects app.cfg in the application directory.
            mConfigFileName = My.Application.Info.DirectoryPath.ToString + "\app.cfg"
        Else
            mConfigFileName = ConfigFile.ToString.Trim
        End If

        DSoptions = New DataSet("Config")
        ' A missing file is not an error. An empty ConfigValue table is built so that GetOption
        ' and SetOption still find their table, also when the file was stored with no options.
        If File.Exists(mConfigFileName) Then
            ' Caricamento del file di configurazione
            DSoptions.ReadXml(mConfigFileName)
        End If
        If DSoptions.Tables("ConfigValue") Is Nothing Then
            ' impostazione predefinita:
            Dim mes As String = "ClassiFT Config" + mConfigFileName + " inesistente..."
            Console.WriteLine(mes)
            Dim tb As New DataTable("ConfigValue")
            Dim columnName As DataColumn = tb.Columns.Add("name", Type.GetType("System.String"))
            Dim columnValue As DataColumn = tb.Columns.Add("value", Type.GetType("System.String"))
            Dim columnDescription As DataColumn = tb.Columns.Add("description", Type.GetType("System.String"))
            ' Name and value are written as attributes and description as element text, so
            ' WriteXml produces elements like <ConfigValue name=".."
            ' value="..">description</ConfigValue>.
            columnName.ColumnMapping = MappingType.Attribute
            columnValue.ColumnMapping = MappingType.Attribute
            columnDescription.ColumnMapping = MappingType.SimpleContent
            DSoptions.Tables.Add(tb)
            mes = "ClassiFT Config" + mConfigFileName + " inesistente, creato vuoto."
            Console.WriteLine(mes)
        End If

    End Sub
    Public Sub Store()
        '  salvataggio nei differenti formti del file settings
        Store(mConfigFileName)

    End Sub
    ''' <summary>
    ''' Storing to another path also changes ConfigFileName, so later calls to Store() write there.
    ''' </summary>
    Public Sub Store(ConfigFile As String)
        ' salvataggio nei differenti formti del file settings
        mConfigFileName = ConfigFile
        '  salvataggio nei differenti formti del file settings
        DSoptions.WriteXml(ConfigFile)
    End Sub
    Public Function GetOption(OptionName As String) As String
        '   Chiama il DB per recuperare il valore corrispondete alla chiave su archivio configurazione
        Dim result As String

        result = ""
        If Not String.IsNullOrEmpty(OptionName) Then
            Dim theDataView As DataView = DSoptions.Tables("ConfigValue").DefaultView
            theDataView.RowFilter = "name='" + OptionName + "'"
            ' When several rows share a name, only the first row in the view is used.
            If theDataView.Count > 0 Then
                result = theDataView(0)("value")
            Else
                result = ""
            End If
        End If
        Return result

    End Function
    Public Sub SetOption(OptionName As String, OptionValue As String)
    ' Imposta una chiave spica OptionName e relativo valore  OptionValue
        Dim theDataView As DataView = DSoptions.Tables("ConfigValue").DefaultView
        theDataView.RowFilter = "name='" + OptionName + "'"
        ' An existing name is updated in place. An unknown name gets a new row appended.
        If theDataView.Count > 0 Then
            theDataView(0)("value") = OptionValue
        Else
            Dim rowOption As DataRow = DSoptions.Tables("ConfigValue").NewRow()
            rowOption("name") = OptionName
            rowOption("value") = OptionValue
            DSoptions.Tables("ConfigValue").Rows.Add(rowOption)
        End If
    End Sub

    Public Function GetOptionBoolean(OptionName As String) As Boolean
        '   Chiama il DB per recuperare il valore corrispondete alla chiave su archivio configurazione
        '   Converte il valore in boolean
        Dim result As String

        result = GetOption(OptionName).Trim
        ' Only "true" in any letter case, after trimming, gives True. Missing or empty values, "1"
        ' and "yes" all give False.
        If result.ToLower = "true" Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Function GetOptionInt32(OptionName As String) As Int32
        '   Chiama il DB per recuperare il valore corrispondete alla chiave su archivio configurazione
        '   Converte il valore in Int32
        Dim result As String
        Dim InResult As Int32

        ' A missing, empty or unparsable value all give 0, so 0 cannot be told apart from absent.
        ' For example, " 42 " gives 42 and "4.2" gives 0.
        result = GetOption(OptionName).Trim
        If String.IsNullOrEmpty(result) Then
            Return 0
        Else
            Try
                InResult = Int32.Parse(result)
            Catch ex As Exception
                InResult = 0
            End Try
            Return InResult
        End If
    End Function
    Public Function GetOptionLong(OptionName As String) As Int64
        '   Chiama il DB per recuperare il valore corrispondete alla chiave su archivio configurazione
        '   Converte il valore in Int64
        Dim result As String
        Dim InResult As Int64

        ' Same rules as GetOptionInt32, but values beyond the Int32 range, such as 5000000000, are
        ' kept.
        result = GetOption(OptionName).Trim
        If String.IsNullOrEmpty(result) Then
            Return 0
        Else
            Try
                InResult = Int64.Parse(result)
            Catch ex As Exception
                InResult = 0
            End Try
            Return InResult
        End If
    End Function
End Class
