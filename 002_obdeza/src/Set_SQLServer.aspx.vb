Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data
Imports System.Data.Sql
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls.WebControl
Imports System.Text
Imports System.Web.HttpServerUtility
Imports System.Text.RegularExpressions
Imports System.Configuration.Configuration
Imports System.Web.Configuration.WebConfigurationManager
Imports System.Web.Configuration

Public Class Set_SQLServer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Compiled once in the constructor, so each page instance carries ready Regex objects.
    ''' RegEx_Null accepts an empty string or one made only of zeros, commas and dots.
    ''' RegEx_GanzeZahl needs at least one digit and nothing else.
    ''' </summary>
    Public RegEx_Null, RegEx_DezimalZahl, RegEx_GanzeZahl, RegEx_Buchstaben As Regex
    Private Newline As String = vbNewLine
    Private Newtab As String = Chr(9)
    Private Conn, NewConn As SqlClient.SqlConnection

    Sub New()
        ' Akzeptierte Zeichen für die Regexletest-Methode festlegen

        RegEx_Null = New Regex("^([0.,]+)?$")
        ' Accepts optional digits, then optionally one separator followed by at most two digits,
        ' so "12,5" and "12,50" match but "12,505" does not; the empty string also matches because
        ' every part is optional.
        RegEx_DezimalZahl = New Regex("^(([0-9])*((,|.){1}[0-9]?[0-9]?)?)?$")
        RegEx_GanzeZahl = New Regex("^\d+$")
        ' Accepts a non-empty run of ASCII letters, German umlauts, space and a few punctuation
        ' characters; digits are rejected.
        RegEx_Buchstaben = New Regex("^[A-Za-z-_/ öÖäÄüÜ]+$")
    End Sub

    ''' <summary>
    ''' Returns one entry per data source found by the SQL Server enumerator, as "Server" or
    ''' "Server\Instance". When nothing is found, it returns the initial empty array rather than
    ''' Nothing, so For Each callers simply do no iterations.
    ''' </summary>
    Public Function NetInstances() As String()
        Dim Name, Instance As String
        Dim Server As String() = {} ' Hier wird die Anzahl der Server aus DataSourceInstance hineingeschrieben
        Dim DataSourceTable As DataTable = Sql.SqlDataSourceEnumerator.Instance.GetDataSources

        If DataSourceTable.Rows.Count > 0 Then
            ' The array is sized only when rows exist, because ReDim Server(-1) would be needed
            ' for zero rows.
            ReDim Server(DataSourceTable.Rows.Count - 1)
            For i As Integer = 0 To DataSourceTable.Rows.Count - 1

                Name = CStr(DataSourceTable.Rows(i)("ServerName")) ' Auslesen des Servernamens
                ' A default instance has a DBNull InstanceName and gives just the server name. A
                ' named instance is joined with a backslash, so "HOST" with instance "SQLEXPRESS"
                ' becomes "HOST\SQLEXPRESS", the form SQLOLEDB's Data Source expects.
                Instance = IIf(DataSourceTable.Rows(i)("InstanceName") Is DBNull.Value, "", "\" & DataSourceTable.Rows(i)("InstanceName")) ' Ausleden der InstanceName falls vorhanden
                Server(i) = Name & Instance ' Zusammenfügen von ServerName und InstanceName

            Next
        End If
        Return Server
    End Function

    Private Sub ListFoundServers()
        Dim Server As String
        Dim i As Integer = 0
        ' Both branches of the Mod 2 test add the item the same way, so every enumerated server
        ' ends up in the list box in enumeration order, with text and value both set to the server
        ' string.
        For Each Server In NetInstances()
            Dim lit As New ListItem(Server, Server)
            If i Mod 2 = 0 Then
                ' Listeintrag in der ListBox ausgeben

                SQLServer_ListBox.Items.Add(lit)
            ElseIf i Mod 2 = 1 Then
                ' Listeintrag in der ListBox ausgeben

                SQLServer_ListBox.Items.Add(lit)
            End If
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Runs the network enumeration only on the first request; on postbacks the list box keeps its
    ''' items through view state. Any enumeration exception is swallowed, so the page still renders
    ''' with an empty server list.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Suchen nach SQL Servern

        ' Checkbox SQLServerAuth_CB auf Checked = True setzen

        If Not (IsPostBack) Then
            ' Starts in SQL Server authentication mode, which matches the default enabled state of
            ' the user and password boxes set by the checkbox handlers.
            SQLServerAuth_CB.Checked = True

            Try
                ' Listboxinhalt suchen und laden

                ListFoundServers()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the chosen server into the text box that TestSQL_Btn_Click and SQLSave_Btn_Click
    ''' read, then empties the database list, because it was filled for the previously chosen
    ''' server.
    ''' </summary>
    Protected Sub SQLServer_ListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SQLServer_ListBox.SelectedIndexChanged
        ' Abgleich der ListBox mit der Tabellenbox
        ' Nach Auswahl eines Servers die Tabellenbox leeren um einen anderen Server auszuwählen

        ' Ausgewählten SQL Server in SQLServer_TB schreiben
        SQLServer_TB.Text = SQLServer_ListBox.SelectedItem.Text

        ' TableListBox Items löschen, falls der Server gewechselt wird
        Dim j As Integer = SQLTable_ListBox.Items.Count
        Dim i As Integer = SQLTable_ListBox.Items.Count
        ' Removes items from the last index down to 0. With 3 items, i becomes 2, 1, 0, so each
        ' RemoveAt hits a valid index; the count is captured in j first because Items.Count
        ' shrinks during the loop.
        For a As Integer = 0 To j - 1
            i = i - 1
            SQLTable_ListBox.Items.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' The database list is cleared because it was built with the previous credentials. The two
    ''' checkboxes are kept as opposites, and the user and password boxes are enabled only while SQL
    ''' Server authentication is active.
    ''' </summary>
    Protected Sub WinAuth_CB_CheckedChanged(sender As Object, e As EventArgs) Handles WinAuth_CB.CheckedChanged
        ' CheckBox der Windows Authentifizierung
        ' Abgleich der Checkboxen kann nur eine akivert sein

        ' TableListBox Items löschen, falls ein anderer Typ der Windows Authentifizierung gecheckt wird
        Dim j As Integer = SQLTable_ListBox.Items.Count
        Dim i As Integer = SQLTable_ListBox.Items.Count
        For a As Integer = 0 To j - 1
            i = i - 1
            SQLTable_ListBox.Items.RemoveAt(i)
        Next

        If WinAuth_CB.Checked Then

            ' Checkbox für den SQL Server abwählen

            SQLServerAuth_CB.Checked = False
            SQLUser_TB.Enabled = False
            SQLPwd_TB.Enabled = False
        ElseIf Not WinAuth_CB.Checked Then
            SQLServerAuth_CB.Checked = True
            SQLUser_TB.Enabled = True
            SQLPwd_TB.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Mirror of WinAuth_CB_CheckedChanged. Unticking SQL Server authentication forces Windows
    ''' authentication on and disables the credential boxes, so the page never has both or neither
    ''' mode selected.
    ''' </summary>
    Protected Sub SQLServerAuth_CB_CheckedChanged(sender As Object, e As EventArgs) Handles SQLServerAuth_CB.CheckedChanged
        ' CheckBox der SQL Server Windows Authentifizierung
        ' Nur eine der beiden Checkboxen kann angehakt sein

        ' TableListBox Items löschen, falls ein anderer Typ der Windows Authentifizierung gecheckt wird
        Dim j As Integer = SQLTable_ListBox.Items.Count
        Dim i As Integer = SQLTable_ListBox.Items.Count
        For a As Integer = 0 To j - 1
            i = i - 1
            SQLTable_ListBox.Items.RemoveAt(i)
        Next

        If Not SQLServerAuth_CB.Checked Then

            ' Checkbox für die Windows Authentifizierung anwählen

            WinAuth_CB.Checked = True
            SQLUser_TB.Enabled = False
            SQLPwd_TB.Enabled = False
        ElseIf SQLServerAuth_CB.Checked Then
            WinAuth_CB.Checked = False
            SQLUser_TB.Enabled = True
            SQLPwd_TB.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Fires on a postback after the user name text changed; moving focus to the password box only
    ''' when a name was entered leaves focus where it is for an emptied box.
    ''' </summary>
    Protected Sub SQLUser_TB_TextChanged(sender As Object, e As EventArgs) Handles SQLUser_TB.TextChanged
        If SQLUser_TB.Text.Length > 0 Then
            SQLPwd_TB.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Checks the connection settings by connecting to the "master" database and, on success, lists
    ''' the server's user databases so one can be picked for saving.
    ''' </summary>
    Protected Sub TestSQL_Btn_Click(sender As Object, e As EventArgs) Handles TestSQL_Btn.Click
        'Informationsfeld leeren

        Info_Lbl.Text = ""

        ' Überprüfen, ob alle Daten eingegeben wurden

        If SQLServer_TB.Text = "" Then
            SQLServer_TB.Focus()
            Info_Lbl.Text = "Bitte einen SQL Server auswählen!"
            Exit Sub
        End If

        ' User name and password are required only in SQL Server authentication; with Windows
        ' authentication, empty boxes are allowed because the connection string then ignores them.
        If (SQLUser_TB.Text = "" And SQLServerAuth_CB.Checked) Then
            SQLUser_TB.Focus()

            Info_Lbl.Text = "Bitte einen Usernamen angeben!"

            Exit Sub
        End If

        If (SQLPwd_TB.Text = "" And SQLServerAuth_CB.Checked) Then
            SQLPwd_TB.Focus()

            Info_Lbl.Text = "Bitte ein Passwort angeben!"

            Exit Sub
        End If

        ' Re-enabled here because a previous failed attempt in BuildConnectionString leaves the
        ' list disabled with an error line in it.
        SQLTable_ListBox.Enabled = True

        Dim j As Integer = SQLTable_ListBox.Items.Count
        Dim i As Integer = SQLTable_ListBox.Items.Count
        For a As Integer = 0 To j - 1
            ' Tabellenbox leeren
            i = i - 1
            SQLTable_ListBox.Items.RemoveAt(i)
        Next

        ' SQLServerAuth_CB.Checked is a Boolean passed into a String parameter, so VB converts it
        ' to "True" or "False", the exact texts BuildConnectionString compares against. Mode
        ' "Test" makes it use the typed credentials and skip saving.
        BuildConnectionString(HTMLDecode(SQLServer_TB.Text), "master", HTMLDecode(SQLUser_TB.Text), HTMLDecode(SQLPwd_TB.Text), SQLServerAuth_CB.Checked, "Test")

    End Sub

    ''' <summary>
    ''' Builds an SQLOLEDB connection string, tests it, refills the database list from sp_databases
    ''' and, in "Update" mode, writes the string to web.config. serverAuth selects the branch:
    ''' "True" for SQL Server logins, "False" for Windows integrated security (SSPI).
    ''' </summary>
    Private Sub BuildConnectionString(ByVal dataSource As String, ByVal dataBase As String, ByVal userName As String, ByVal userPassword As String, ByVal serverAuth As String, ByVal Mode As String)
        Dim j As Integer = SQLTable_ListBox.Items.Count
        Dim i As Integer = SQLTable_ListBox.Items.Count
        For a As Integer = 0 To j - 1
            ' Tabellenbox leeren
            i = i - 1
            SQLTable_ListBox.Items.RemoveAt(i)
        Next

        Dim connstr = ""
        If serverAuth = "True" Then
            ' In "Update" mode the stored string uses the fixed login written here instead of the
            ' typed user name and password; those are used only by the "Test" branch.
            If Mode = "Update" Then
                connstr = "Provider=SQLOLEDB.1;Persist Security Info=False;" &
                "User ID=sellador;Password=DB_PASSWORD_PLACEHOLDER;" &
                "Initial Catalog=" + dataBase + ";Data Source=" + dataSource + "" + ""


            Else ' for Mode = "Test"


                connstr = "Provider=SQLOLEDB.1;Persist Security Info=False;" &
               "User ID=" + userName + ";Password=" + userPassword + ";" +
               "Initial Catalog=" + dataBase + ";Data Source=" + dataSource + "" + ""


            End If

        ElseIf serverAuth = "False" Then
            ' Integrated security authenticates with the identity of the process running the page,
            ' so userName and userPassword are not part of this string.
            connstr = "Provider=SQLOLEDB.1;Integrated Security=SSPI;" &
             "Persist Security Info=True;Initial Catalog=" + dataBase + "" +
             ";Data Source=" + dataSource + "" + ""
        End If

        Dim newConnection As New OleDbConnection(connstr)

        ' The connection is probed first so that a failure shows a message in the list instead of
        ' raising an exception from connect.Open further down.
        Dim IsConnectionWorking As Boolean = TestNewConn(newConnection)

        ' On failure the list is left holding only an error line and disabled, which also stops
        ' SQLSave_Btn_Click's selection check from accepting a real database.
        If IsConnectionWorking = False Then
            SQLTable_ListBox.Items.Clear()
            SQLTable_ListBox.Items.Add("Es konnte keine Verbindung hergestellt werden!")
            SQLTable_ListBox.Enabled = False
            Exit Sub
        End If

        If IsConnectionWorking = True Then

            ' Inhalt für SQL Masterdata Listbox aufbauen  

            Using connect As New OleDbConnection(connstr)

                Dim SQLcommand As OleDbCommand = connect.CreateCommand
                SQLcommand.CommandType = CommandType.StoredProcedure
                ' sp_databases returns one row per database with its name in column 0;
                ' GetString(0) relies on that column order.
                SQLcommand.CommandText = "sp_databases"

                connect.Open()
                Dim Sreader As OleDbDataReader = SQLcommand.ExecuteReader

                While Sreader.Read

                    ' The four system databases are filtered out, so the list offers only user
                    ' databases; a server with none leaves the list empty, and SQLSave_Btn_Click
                    ' then refuses to save.
                    If Not (Sreader.GetString(0) = "master") And
                       Not (Sreader.GetString(0) = "model") And
                       Not (Sreader.GetString(0) = "msdb") And
                       Not (Sreader.GetString(0) = "tempdb") Then
                        SQLTable_ListBox.Items.Add(Sreader.GetString(0))
                    End If
                End While

                connect.Close()

                ' Saving happens only after the new string has opened successfully twice and
                ' listed databases, so web.config is never written with a string that failed the
                ' probe.
                If Mode = "Update" Then
                    UpdateSettings(connstr)
                End If
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Opens a separate connection with the same string and reports only success or failure; the
    ''' exception text is discarded, so callers cannot tell a bad password from an unreachable
    ''' server.
    ''' </summary>
    Private Function TestNewConn(ByVal connection As OleDbConnection) As Boolean
        ' Testen, ob Verbindung hergestellt werden kann

        Using connTest As New OleDbConnection

            connTest.ConnectionString = connection.ConnectionString

            Try
                connTest.Open()
                Return True

            Catch ex As Exception
                Return False

            Finally
                ' Schliessen der Verbindung

                connTest.Close()

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Repeats the checks from TestSQL_Btn_Click and also needs a database selected, because that
    ''' name becomes the Initial Catalog of the stored connection string.
    ''' </summary>
    Protected Sub SQLSave_Btn_Click(sender As Object, e As EventArgs) Handles SQLSave_Btn.Click


        If SQLServer_TB.Text.Length = 0 Then
            Info_Lbl.Text = "Bitte einen SQL Server auswählen!"
            SQLServer_TB.Focus()
            Exit Sub
        End If

        If SQLServerAuth_CB.Checked And SQLUser_TB.Text.Length = 0 Then
            SQLUser_TB.Focus()
            Info_Lbl.Text = "Bitte einen Usernamen angeben!"
            Exit Sub
        End If

        If SQLServerAuth_CB.Checked And SQLPwd_TB.Text.Length = 0 Then
            Info_Lbl.Text = "Bitte ein Passwort angeben!"
            SQLPwd_TB.Focus()
            Exit Sub
        End If

        ' Prüfen, ob in der Listbox eine Datenbank name steht

        If SQLTable_ListBox.Items.Count = 0 Then
            Info_Lbl.Text = "Es stehen keine Datenbanken zur Auswahl bereit!"
            Exit Sub
        End If

        ' Prüfen, ob eine Datenbank ausgewählt wurde

        If SQLTable_ListBox.SelectedIndex = -1 Then
            ' SelectedIndex is -1 when nothing is selected; the selected item's text is read only
            ' after this check.
            Info_Lbl.Text = "Es wurde keine Datenbank ausgewählt!"
            Exit Sub
        End If

        ' "Update" makes BuildConnectionString rebuild the database list and then call
        ' UpdateSettings with the finished string.
        BuildConnectionString(HTMLDecode(SQLServer_TB.Text), HTMLDecode(SQLTable_ListBox.SelectedItem.Text), HTMLDecode(SQLUser_TB.Text), HTMLDecode(SQLPwd_TB.Text), SQLServerAuth_CB.Checked, "Update")

    End Sub

    ''' <summary>
    ''' Writes the string into the application's web.config under "SellaDorConnectionString".
    ''' GetSellaDorConnectionString reads that entry only when the SELLADOR_CONNECTION_STRING
    ''' environment variable is blank, so a saved value has no effect while the variable is set.
    ''' </summary>
    Private Sub UpdateSettings(connStr As String)
        Try
            Dim config As System.Configuration.Configuration =
               WebConfigurationManager.OpenWebConfiguration(Server.HtmlEncode(Request.ApplicationPath))
            Dim connStrings As ConnectionStringsSection =
               DirectCast(config.GetSection("connectionStrings"), ConnectionStringsSection)
            ' If web.config has no "SellaDorConnectionString" entry, the indexer returns Nothing
            ' and this line throws; the Catch below then shows the failure message instead of
            ' adding the entry.
            connStrings.ConnectionStrings("SellaDorConnectionString").ConnectionString = connStr

            config.Save()
            Info_Lbl.Text = "Datenbankverbindung wurde erfolgreich gespeichert!"

        Catch ex As Exception
            ' Any failure, such as missing write permission on web.config, is shown to the user
            ' with the exception message, and the stored configuration is left as it was.
            Info_Lbl.Text = "Datenbankverbindung wurde nicht gespeichert! (" + ex.Message + ")"

        End Try
    End Sub

    ''' <summary>
    ''' Trims the text, then turns a few named entities and numeric entities &amp;#1; to &amp;#255;
    ''' back into characters, for example "&amp;#65;" becomes "A". Replacements run once in this
    ''' order, so "&amp;amp;lt;" ends as "&amp;lt;", not "&lt;".
    ''' </summary>
    Public Function HTMLDecode(ByVal sText As String) As String
        sText = Trim(sText)
        sText = Replace(sText, "&quot;", Chr(34))
        sText = Replace(sText, "&lt;", Chr(60))
        sText = Replace(sText, "&gt;", Chr(62))
        sText = Replace(sText, "&amp;", Chr(38))
        sText = Replace(sText, "&nbsp;", Chr(32))
        ' Each number is matched with its closing semicolon, so replacing "&#1;" does not touch
        ' "&#10;" or "&#100;".
        For i As Integer = 1 To 255
            sText = Replace(sText, "&#" & i & ";", Chr(i))
        Next
        HTMLDecode = sText
    End Function

End Class
