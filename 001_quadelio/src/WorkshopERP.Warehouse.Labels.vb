' Lists the label printers available to a device and prints goods-receipt labels on them for a
' warehouse web service. The shared entry points build their own Database from a connection string
' and check the caller's permission for "frmLagerzugang" through Registration. They then hand off
' to the instance methods and dispose the database in Finally. A print loads an active printer,
' the receipt position row and the newest active template for the printer's language. It fills the
' template's raw text and sends it over TCP or to a file path once per copy. Errors come back in
' response fields rather than as exceptions, with MessageID -2 for OleDb errors and -1 for others,
' and every print outcome is logged before it is returned.
Imports System.Data.OleDb
Imports quadelio.General
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

Partial Public Class WorkshopERP
    Partial Public Class Warehouse


#Region "Declarations"

        ''' <summary>
        ''' Each Warehouse instance keeps the database it was given.
        ''' </summary>
        Private mydb As Database

#End Region

        ''' <summary>
        ''' Of these movement codes, this file only uses LAGERZUGANG, to restrict label data to rows
        ''' whose Bewegart marks a stock receipt.
        ''' </summary>
        Public Const LAGERZUGANG As Integer = 1
        Public Const LAGERZUGANGINVENTUR As Integer = 2
        Public Const LAGERABGANG As Integer = 3
        Public Const LAGERABGANGINVENTUR As Integer = 4

        ''' <summary>
        ''' The result always has a header element at index 0, and on success elements 1..N mirror
        ''' the table rows in order. For example, with two printers the array has three elements and
        ''' arrp(1) is built from dt.Rows(0). An empty table or any error yields a single-element
        ''' array instead.
        ''' </summary>
        Public Function GetLabelPrinters(DeviceID As String) As LabelPrinter_Response()
            Dim dt As DataTable
            Try
                dt = GetActiveLabelPrinterTable(DeviceID)
                If (dt.Rows.Count > 0) Then
                    ' VB declares the upper bound here, so the array has Rows.Count + 1 elements,
                    ' and the extra slot 0 is the summary header.
                    Dim arrp(dt.Rows.Count) As LabelPrinter_Response

                    arrp(0).IsSuccessful = True
                    ' Str reserves a leading space for the sign, so two rows produce "List
                    ' successful - Rows: 2".
                    arrp(0).Message = "List successful - Rows:" + Str(dt.Rows.Count)
                    arrp(0).MessageID = 663
                    arrp(0).DisplayName = ""
                    arrp(0).PrinterLanguage = ""

                    ' The loop index is the array slot and also the reported Index, so the data
                    ' row is a - 1.
                    For a As Integer = 1 To dt.Rows.Count
                        arrp(a).IsSuccessful = True
                        arrp(a).Message = "List successful - Row:" + Str(a)
                        arrp(a).MessageID = 663
                        arrp(a).Index = a
                        ' GetIntegerValue gives 0 when the column is missing or null, so a 0
                        ' PrinterID marks an unusable row.
                        arrp(a).PrinterID = GetIntegerValue(dt.Rows(a - 1), "ID")
                        arrp(a).DisplayName = GetStringValue(dt.Rows(a - 1), "DisplayName")
                        arrp(a).PrinterLanguage = GetStringValue(dt.Rows(a - 1), "PrinterLanguage")
                    Next

                    Return arrp
                End If

                ' An empty list still counts as successful, but MessageID 664 instead of 663 lets
                ' callers tell it apart from a filled list.
                Dim arr(0) As LabelPrinter_Response

                arr(0).IsSuccessful = True
                arr(0).Message = "List successful - Rows: 0"
                arr(0).MessageID = 664
                arr(0).DisplayName = ""
                arr(0).PrinterLanguage = ""

                Return arr
            Catch exOleDB As OleDbException
                Dim arr(0) As LabelPrinter_Response

                arr(0).IsSuccessful = False
                arr(0).Message = exOleDB.Message
                arr(0).MessageID = -2
                arr(0).DisplayName = ""
                arr(0).PrinterLanguage = ""

                Return arr
            Catch ex As Exception
                Dim arr(0) As LabelPrinter_Response

                arr(0).IsSuccessful = False
                arr(0).Message = ex.Message
                arr(0).MessageID = -1
                arr(0).DisplayName = ""
                arr(0).PrinterLanguage = ""

                Return arr
            End Try
        End Function

        ''' <summary>
        ''' On denied permission it returns one element carrying the validation's own IsSuccessful,
        ''' Message and MessageID. The Finally block disposes the database on every path, after the
        ''' instance result has already been built.
        ''' </summary>
        Public Shared Function GetLabelPrinters(ConnectionString As String, User As String, Password As String, DeviceID As String) As LabelPrinter_Response()
            Dim mydb As Database = New Database(ConnectionString)
            Dim mreg As Registration = New Registration(mydb)
            Dim response As General_Response
            Dim myWarehouse As Warehouse = New Warehouse(mydb)

            Try
                response = mreg.ValidateWebservicePermission(User, Password, "frmLagerzugang", DeviceID)
                If (response.IsSuccessful = True) Then
                    Return myWarehouse.GetLabelPrinters(DeviceID)
                End If

                Dim arr(0) As LabelPrinter_Response
                arr(0).IsSuccessful = response.IsSuccessful
                arr(0).Message = response.Message
                arr(0).MessageID = response.MessageID
                arr(0).DisplayName = ""
                arr(0).PrinterLanguage = ""
                Return arr

            Catch ex As Exception
                Dim arr(0) As LabelPrinter_Response
                arr(0).IsSuccessful = False
                arr(0).Message = ex.Message
                arr(0).MessageID = -1
                arr(0).DisplayName = ""
                arr(0).PrinterLanguage = ""
                Return arr
            Finally
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Cheap parameter checks run before any lookups. The printer must be loaded before the
        ''' template, because the template query is keyed by the printer's language. Every exit,
        ''' including the exception paths, goes through FinishPrintLabel, so each attempt writes one
        ''' log row.
        ''' </summary>
        Public Function PrintReceiptLabel(ReceiptPositionID As Integer, PrinterID As Integer, Copies As Integer, DeviceID As String) As General_Response
            Dim printer As LabelPrinterConfig = New LabelPrinterConfig()
            Dim template As LabelTemplateConfig = New LabelTemplateConfig()
            Dim labelData As ReceiptLabelData = New ReceiptLabelData()
            Dim renderedLabel As String = ""
            Dim renderMessage As String = ""

            Try
                If (ReceiptPositionID <= 0) Then
                    Return FinishPrintLabel(False, "Invalid ReceiptPositionID", -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                ' For example, 0 or 101 copies are rejected and 100 is accepted; the upper bound
                ' caps how many connections or file writes one call can cause.
                If (Copies < 1 OrElse Copies > 100) Then
                    Return FinishPrintLabel(False, "Copies must be between 1 and 100", -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                If (LoadActiveLabelPrinter(PrinterID, printer) = False) Then
                    Return FinishPrintLabel(False, "Label printer not found or inactive", -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                If (LoadReceiptLabelData(ReceiptPositionID, labelData) = False) Then
                    Return FinishPrintLabel(False, "Receipt position not found", -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                ' The template type is fixed to "Lagerzugang", and the language has already been
                ' upper-cased by LoadActiveLabelPrinter.
                If (LoadActiveLabelTemplate("Lagerzugang", printer.PrinterLanguage, template) = False) Then
                    Return FinishPrintLabel(False, "No active label template found for Lagerzugang/" + printer.PrinterLanguage, -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                If (TryRenderLabelTemplate(template.TemplateJson, labelData, renderedLabel, renderMessage) = False) Then
                    Return FinishPrintLabel(False, renderMessage, -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
                End If

                ' Sending throws on failure, so control falls into the Catch blocks and the
                ' attempt is logged as failed. Copies sent before the failure stay printed, while
                ' the log records the requested count.
                SendLabelToPrinter(printer, renderedLabel, Copies)

                ' MessageID 665 marks a printed label; the failure paths above all use -1.
                Return FinishPrintLabel(True, "Receipt label printed successfully", 665, ReceiptPositionID, PrinterID, DeviceID, Copies)
            Catch exOleDB As OleDbException
                Return FinishPrintLabel(False, exOleDB.Message, -2, ReceiptPositionID, PrinterID, DeviceID, Copies)
            Catch ex As Exception
                Return FinishPrintLabel(False, ex.Message, -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
            End Try
        End Function

        ''' <summary>
        ''' A denied request also goes through FinishPrintLabel, so refusals are logged with the
        ''' same database before the Finally block disposes it.
        ''' </summary>
        Public Shared Function PrintReceiptLabel(ConnectionString As String, User As String, Password As String, DeviceID As String, ReceiptPositionID As Integer, PrinterID As Integer, Copies As Integer) As General_Response
            Dim mydb As Database = New Database(ConnectionString)
            Dim mreg As Registration = New Registration(mydb)
            Dim response As General_Response
            Dim myWarehouse As Warehouse = New Warehouse(mydb)

            Try
                response = mreg.ValidateWebservicePermission(User, Password, "frmLagerzugang", DeviceID)
                If (response.IsSuccessful = True) Then
                    Return myWarehouse.PrintReceiptLabel(ReceiptPositionID, PrinterID, Copies, DeviceID)
                End If

                Return myWarehouse.FinishPrintLabel(response.IsSuccessful, response.Message, response.MessageID, ReceiptPositionID, PrinterID, DeviceID, Copies)
            Catch ex As Exception
                Return myWarehouse.FinishPrintLabel(False, ex.Message, -1, ReceiptPositionID, PrinterID, DeviceID, Copies)
            Finally
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' A non-blank DeviceID with at least one active mapping gets only its mapped active
        ''' printers, with the default mapping first and the rest by name. For example, a device
        ''' with no active mapping, or a blank DeviceID, gets every active printer sorted by
        ''' DisplayName.
        ''' </summary>
        Private Function GetActiveLabelPrinterTable(DeviceID As String) As DataTable
            If (Trim(DeviceID) <> "" AndAlso HasActiveLabelPrinterDeviceMap(DeviceID) = True) Then
                ' OleDb binds "?" placeholders by position, so the parameter name is ignored and
                ' only the order of the AddWithValue calls counts.
                Using cmd As OleDbCommand = mydb.CreateCommand("SELECT p.ID, p.DisplayName, p.PrinterLanguage FROM MDELabelPrinters p INNER JOIN MDELabelPrinterDeviceMap m ON p.ID = m.PrinterID WHERE p.IsActive = 1 AND m.IsActive = 1 AND m.DeviceID = ? ORDER BY m.IsDefault DESC, p.DisplayName")
                    cmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                    Return FillDataTable(cmd)
                End Using
            End If

            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT ID, DisplayName, PrinterLanguage FROM MDELabelPrinters WHERE IsActive = 1 ORDER BY DisplayName")
                Return FillDataTable(cmd)
            End Using
        End Function

        Private Function HasActiveLabelPrinterDeviceMap(DeviceID As String) As Boolean
            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT COUNT(*) FROM MDELabelPrinterDeviceMap WHERE IsActive = 1 AND DeviceID = ?")
                cmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                ' COUNT(*) comes back as a boxed number; any positive count means the filtered
                ' query above will be used.
                Return (Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0)
            End Using
        End Function

        ''' <summary>
        ''' Fills the ByRef config only when an active row with this ID exists. TargetType and
        ''' PrinterLanguage are upper-cased so that the later "TCP"/"UNC" dispatch and the template
        ''' lookup see one spelling.
        ''' </summary>
        Private Function LoadActiveLabelPrinter(PrinterID As Integer, ByRef Printer As LabelPrinterConfig) As Boolean
            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT TOP 1 ID, DisplayName, TargetType, HostNameOrPath, Port, PrinterLanguage FROM MDELabelPrinters WHERE ID = ? AND IsActive = 1")
                cmd.Parameters.AddWithValue("@PrinterID", PrinterID)
                Using sr As OleDbDataReader = cmd.ExecuteReader()
                    If (sr.Read()) Then
                        Printer.PrinterID = ReadInteger(sr, "ID")
                        Printer.DisplayName = ReadString(sr, "DisplayName")
                        Printer.TargetType = UCase(ReadString(sr, "TargetType"))
                        Printer.HostNameOrPath = ReadString(sr, "HostNameOrPath")
                        Printer.Port = ReadInteger(sr, "Port")
                        ' A null or unreadable Port comes back from ReadInteger as 0, so it and
                        ' any negative value fall back to 9100.
                        If (Printer.Port <= 0) Then Printer.Port = 9100
                        Printer.PrinterLanguage = UCase(ReadString(sr, "PrinterLanguage"))
                        Return True
                    End If
                End Using
            End Using

            Return False
        End Function

        ''' <summary>
        ''' When several active templates match, the highest VersionNo wins and ties go to the
        ''' highest ID.
        ''' </summary>
        Private Function LoadActiveLabelTemplate(TemplateType As String, PrinterLanguage As String, ByRef Template As LabelTemplateConfig) As Boolean
            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT TOP 1 ID, TemplateJson FROM MDELabelTemplates WHERE IsActive = 1 AND TemplateType = ? AND PrinterLanguage = ? ORDER BY VersionNo DESC, ID DESC")
                cmd.Parameters.AddWithValue("@TemplateType", TemplateType)
                cmd.Parameters.AddWithValue("@PrinterLanguage", PrinterLanguage)
                Using sr As OleDbDataReader = cmd.ExecuteReader()
                    If (sr.Read()) Then
                        Template.TemplateID = ReadInteger(sr, "ID")
                        Template.TemplateJson = ReadString(sr, "TemplateJson")
                        Return True
                    End If
                End Using
            End Using

            Return False
        End Function

        ''' <summary>
        ''' Any OleDbException from the query with the stock-place join is answered by retrying
        ''' without that join. Both queries select the same columns, so FillReceiptLabelData works
        ''' for either.
        ''' </summary>
        Private Function LoadReceiptLabelData(ReceiptPositionID As Integer, ByRef LabelData As ReceiptLabelData) As Boolean
            Try
                Return LoadReceiptLabelDataWithStockPlace(ReceiptPositionID, LabelData)
            Catch exOleDB As OleDbException
                Return LoadReceiptLabelDataWithoutStockPlace(ReceiptPositionID, LabelData)
            End Try
        End Function

        Private Function LoadReceiptLabelDataWithStockPlace(ReceiptPositionID As Integer, ByRef LabelData As ReceiptLabelData) As Boolean
            ' The stock-place join adds no selected columns and may multiply rows, and TOP 1 keeps
            ' one. The Bewegart filter means an ID that is not a receipt movement returns False
            ' and reads as "Receipt position not found".
            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT TOP 1 lb.ID, lb.Menge, lb.[E-Preis], lb.Lagerstelle, lb.Datum, a.ArtikelNr, a.Artikelbez, a.ArtikelbezLang, lb.LieferantenID, l.LieferantenNr, l.Lieferantenname FROM ((Lagerbewegungen lb LEFT JOIN Artikel a ON lb.ArtikelID = a.ID) LEFT JOIN Lieferanten l ON lb.LieferantenID = l.LieferantenNr) LEFT JOIN abfr_artikellagerstellen al ON lb.ArtikelID = al.ArtikelID AND lb.Lagerstelle = al.Lagerstelle WHERE lb.ID = ? AND lb.Bewegart = ?")
                cmd.Parameters.AddWithValue("@ReceiptPositionID", ReceiptPositionID)
                cmd.Parameters.AddWithValue("@Bewegart", LAGERZUGANG)
                Using sr As OleDbDataReader = cmd.ExecuteReader()
                    If (sr.Read()) Then
                        FillReceiptLabelData(sr, LabelData)
                        Return True
                    End If
                End Using
            End Using

            Return False
        End Function

        Private Function LoadReceiptLabelDataWithoutStockPlace(ReceiptPositionID As Integer, ByRef LabelData As ReceiptLabelData) As Boolean
            ' Same columns and filters as the stock-place variant, with only the article and
            ' supplier joins.
            Using cmd As OleDbCommand = mydb.CreateCommand("SELECT TOP 1 lb.ID, lb.Menge, lb.[E-Preis], lb.Lagerstelle, lb.Datum, a.ArtikelNr, a.Artikelbez, a.ArtikelbezLang, lb.LieferantenID, l.LieferantenNr, l.Lieferantenname FROM (Lagerbewegungen lb LEFT JOIN Artikel a ON lb.ArtikelID = a.ID) LEFT JOIN Lieferanten l ON lb.LieferantenID = l.LieferantenNr WHERE lb.ID = ? AND lb.Bewegart = ?")
                cmd.Parameters.AddWithValue("@ReceiptPositionID", ReceiptPositionID)
                cmd.Parameters.AddWithValue("@Bewegart", LAGERZUGANG)
                Using sr As OleDbDataReader = cmd.ExecuteReader()
                    If (sr.Read()) Then
                        FillReceiptLabelData(sr, LabelData)
                        Return True
                    End If
                End Using
            End Using

            Return False
        End Function

        ''' <summary>
        ''' Applies fallbacks so templates get usable text: the matchcode copies ArtikelNr, and an
        ''' empty short description takes the long one. A missing supplier match shows the raw
        ''' LieferantenID, and a missing date becomes the current time.
        ''' </summary>
        Private Sub FillReceiptLabelData(sr As OleDbDataReader, ByRef LabelData As ReceiptLabelData)
            LabelData.ReceiptPositionID = ReadInteger(sr, "ID")
            LabelData.ArtikelNr = ReadString(sr, "ArtikelNr")
            LabelData.ArtikelMatchcode = LabelData.ArtikelNr
            LabelData.ArtikelBezeichnung = ReadString(sr, "Artikelbez")
            If (LabelData.ArtikelBezeichnung = "") Then LabelData.ArtikelBezeichnung = ReadString(sr, "ArtikelbezLang")
            LabelData.LieferantenNr = ReadString(sr, "LieferantenNr")
            If (LabelData.LieferantenNr = "") Then LabelData.LieferantenNr = ReadString(sr, "LieferantenID")
            LabelData.Lieferant = ReadString(sr, "Lieferantenname")
            LabelData.Lagerstelle = ReadString(sr, "Lagerstelle")
            LabelData.Menge = ReadDouble(sr, "Menge")
            LabelData.EPreis = ReadDouble(sr, "E-Preis")
            LabelData.Datum = ReadDate(sr, "Datum")
            ' ReadDate returns Nothing, the default Date, for null or unreadable values, and that
            ' is what this comparison detects.
            If (LabelData.Datum = Nothing) Then LabelData.Datum = Now
        End Sub

        ''' <summary>
        ''' The template JSON must be an object with a string "raw" property. Each {{Name}} key is
        ''' replaced with a sanitized value, and any leftover {{word}} fails the render. Problems
        ''' are reported through Message and a False return, never thrown to the caller.
        ''' </summary>
        Private Function TryRenderLabelTemplate(TemplateJson As String, LabelData As ReceiptLabelData, ByRef RenderedLabel As String, ByRef Message As String) As Boolean
            Try
                Using doc As JsonDocument = JsonDocument.Parse(TemplateJson)
                    Dim root As JsonElement = doc.RootElement
                    Dim rawElement As JsonElement
                    ' TryGetProperty throws InvalidOperationException when the root is not an
                    ' object, for example a JSON array, and the general Catch below turns that
                    ' into Message.
                    If (root.TryGetProperty("raw", rawElement) = False) Then
                        Message = "Label template JSON must contain a raw property"
                        Return False
                    End If

                    ' The text is taken out before the JsonDocument is disposed; a JSON null
                    ' yields Nothing, and a number or object makes GetString throw.
                    RenderedLabel = rawElement.GetString()
                End Using

                ' Whitespace-only raw content is rejected the same as a missing value.
                If (RenderedLabel Is Nothing OrElse Trim(RenderedLabel) = "") Then
                    Message = "Label template raw content is empty"
                    Return False
                End If

                ' Numbers and dates use the current culture. For example, Menge 12.5 renders as
                ' "12,5" under a German culture, and 3 as "3". EPreis 4.5 becomes "4,50", while
                ' the ID stays invariant, so 1234 never gets a group separator.
                Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                    {"{{ArtikelNr}}", SanitizeLabelValue(LabelData.ArtikelNr)},
                    {"{{ArtikelMatchcode}}", SanitizeLabelValue(LabelData.ArtikelMatchcode)},
                    {"{{ArtikelBezeichnung}}", SanitizeLabelValue(LabelData.ArtikelBezeichnung)},
                    {"{{LieferantenNr}}", SanitizeLabelValue(LabelData.LieferantenNr)},
                    {"{{Lieferant}}", SanitizeLabelValue(LabelData.Lieferant)},
                    {"{{Lagerstelle}}", SanitizeLabelValue(LabelData.Lagerstelle)},
                    {"{{Menge}}", SanitizeLabelValue(LabelData.Menge.ToString("0.##", CultureInfo.CurrentCulture))},
                    {"{{EPreis}}", SanitizeLabelValue(LabelData.EPreis.ToString("0.00", CultureInfo.CurrentCulture))},
                    {"{{ReceiptPositionID}}", SanitizeLabelValue(LabelData.ReceiptPositionID.ToString(CultureInfo.InvariantCulture))},
                    {"{{Datum}}", SanitizeLabelValue(LabelData.Datum.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture))}
                }

                ' Plain string replacement swaps every occurrence of each key, so a placeholder
                ' may appear several times in the template.
                For Each entry In values
                    RenderedLabel = RenderedLabel.Replace(entry.Key, entry.Value)
                Next

                ' Only names made of letters, digits and underscores are detected. For example,
                ' "{{Charge}}" fails the render, but "{{ Menge }}" with spaces is not matched and
                ' is sent as printed text. Substituted data values are checked too, so a field
                ' that itself contains "{{Abc}}" also fails.
                If (Regex.IsMatch(RenderedLabel, "\{\{[A-Za-z0-9_]+\}\}")) Then
                    Message = "Label template contains unsupported placeholders"
                    Return False
                End If

                Message = ""
                Return True
            Catch ex As JsonException
                Message = "Invalid label template JSON: " + ex.Message
                Return False
            Catch ex As Exception
                Message = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Drops control characters below 32, DEL, '^' and '~', and keeps everything else,
        ''' including non-ASCII letters and braces. For example, "A^1~" followed by a tab and "B"
        ''' becomes "A1B", so field data cannot add line breaks or those two characters to the label
        ''' text.
        ''' </summary>
        Private Shared Function SanitizeLabelValue(Value As String) As String
            If (Value Is Nothing) Then Return ""

            Dim builder As StringBuilder = New StringBuilder()
            For Each c As Char In Value
                If (c >= ChrW(32) AndAlso c <> ChrW(127) AndAlso c <> "^"c AndAlso c <> "~"c) Then
                    builder.Append(c)
                End If
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Upper-cases again, so a config built outside LoadActiveLabelPrinter still matches. An
        ''' unknown type throws, which PrintReceiptLabel reports with MessageID -1.
        ''' </summary>
        Private Shared Sub SendLabelToPrinter(Printer As LabelPrinterConfig, LabelText As String, Copies As Integer)
            Select Case UCase(Printer.TargetType)
                Case "TCP"
                    SendLabelToTcpPrinter(Printer, LabelText, Copies)
                Case "UNC"
                    SendLabelToUncPrinter(Printer, LabelText, Copies)
                Case Else
                    Throw New InvalidOperationException("Unsupported label printer target type: " + Printer.TargetType)
            End Select
        End Sub

        ''' <summary>
        ''' The text is encoded once as UTF-8, and each copy opens its own connection, writes the
        ''' whole payload and closes. For example, Copies = 3 makes three connections. A connect or
        ''' write failure throws and skips the remaining copies.
        ''' </summary>
        Private Shared Sub SendLabelToTcpPrinter(Printer As LabelPrinterConfig, LabelText As String, Copies As Integer)
            Dim payload As Byte() = Encoding.UTF8.GetBytes(LabelText)

            For copyIndex As Integer = 1 To Copies
                Using client As TcpClient = New TcpClient()
                    ' The 10-second timeouts bound the writes on an open connection; Connect
                    ' itself is not covered by them.
                    client.SendTimeout = 10000
                    client.ReceiveTimeout = 10000
                    client.Connect(Printer.HostNameOrPath, Printer.Port)

                    Using stream As NetworkStream = client.GetStream()
                        stream.Write(payload, 0, payload.Length)
                        stream.Flush()
                    End Using
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Each copy opens the path with FileMode.Create, writes the UTF-8 payload and closes the
        ''' file, so every copy is delivered as a separate write job to the path.
        ''' </summary>
        Private Shared Sub SendLabelToUncPrinter(Printer As LabelPrinterConfig, LabelText As String, Copies As Integer)
            For copyIndex As Integer = 1 To Copies
                Using stream As FileStream = New FileStream(Printer.HostNameOrPath, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    Dim payload As Byte() = Encoding.UTF8.GetBytes(LabelText)
                    stream.Write(payload, 0, payload.Length)
                    stream.Flush()
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Single exit for every print outcome: it builds the response and logs it before
        ''' returning, so the log row and the caller's answer always carry the same values.
        ''' </summary>
        Private Function FinishPrintLabel(IsSuccessful As Boolean, Message As String, MessageID As Integer, ReceiptPositionID As Integer, PrinterID As Integer, DeviceID As String, Copies As Integer) As General_Response
            Dim r As General_Response
            r.IsSuccessful = IsSuccessful
            r.Message = Message
            r.MessageID = MessageID
            LogLabelPrintJob(ReceiptPositionID, PrinterID, DeviceID, Copies, r)
            Return r
        End Function

        ''' <summary>
        ''' The timestamp comes from the database server's UTC clock, not the application's. Null
        ''' DeviceID and Message are stored as empty strings so the insert does not depend on null
        ''' handling.
        ''' </summary>
        Private Sub LogLabelPrintJob(ReceiptPositionID As Integer, PrinterID As Integer, DeviceID As String, Copies As Integer, Response As General_Response)
            Try
                Using cmd As OleDbCommand = mydb.CreateCommand("INSERT INTO MDELabelPrintLog (ReceiptPositionID, PrinterID, DeviceID, Copies, IsSuccessful, Message, CreatedAt) VALUES (?, ?, ?, ?, ?, ?, SYSUTCDATETIME())")
                    cmd.Parameters.AddWithValue("@ReceiptPositionID", ReceiptPositionID)
                    cmd.Parameters.AddWithValue("@PrinterID", PrinterID)
                    cmd.Parameters.AddWithValue("@DeviceID", If(DeviceID Is Nothing, "", DeviceID))
                    cmd.Parameters.AddWithValue("@Copies", Copies)
                    cmd.Parameters.AddWithValue("@IsSuccessful", Response.IsSuccessful)
                    cmd.Parameters.AddWithValue("@Message", If(Response.Message Is Nothing, "", Response.Message))
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Printing should not fail only because protocol logging is unavailable.
            End Try
        End Sub

        ''' <summary>
        ''' Loads every row of the command's result into a new table; only the adapter is disposed,
        ''' and the command stays owned by the caller's Using block.
        ''' </summary>
        Private Shared Function FillDataTable(cmd As OleDbCommand) As DataTable
            Dim dt As DataTable = New DataTable()
            Using da As OleDbDataAdapter = New OleDbDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' A missing column makes GetOrdinal throw, and that, a null or any other error all yield
        ''' "". Values are turned into text with their own ToString.
        ''' </summary>
        Private Shared Function ReadString(sr As OleDbDataReader, ColumnName As String) As String
            Try
                Dim idx As Integer = sr.GetOrdinal(ColumnName)
                If (Not sr.IsDBNull(idx)) Then
                    Return sr.GetValue(idx).ToString()
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Goes through ReadString and then parses with the invariant culture. For example, a value
        ''' whose text is "12.5" fails Convert.ToInt32 and yields 0, as do null and missing columns.
        ''' </summary>
        Private Shared Function ReadInteger(sr As OleDbDataReader, ColumnName As String) As Integer
            Try
                Dim tmp As String = ReadString(sr, ColumnName)
                If (tmp <> "") Then Return Convert.ToInt32(tmp, CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Converts the raw value directly, so numeric columns need no text round trip; strings are
        ''' parsed with the current culture, and any failure yields 0.
        ''' </summary>
        Private Shared Function ReadDouble(sr As OleDbDataReader, ColumnName As String) As Double
            Try
                Dim idx As Integer = sr.GetOrdinal(ColumnName)
                If (Not sr.IsDBNull(idx)) Then Return Convert.ToDouble(sr.GetValue(idx), CultureInfo.CurrentCulture)
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Returns Nothing, the default Date, on null, missing column or conversion failure;
        ''' FillReceiptLabelData checks for exactly that value.
        ''' </summary>
        Private Shared Function ReadDate(sr As OleDbDataReader, ColumnName As String) As Date
            Try
                Dim idx As Integer = sr.GetOrdinal(ColumnName)
                If (Not sr.IsDBNull(idx)) Then Return Convert.ToDateTime(sr.GetValue(idx), CultureInfo.CurrentCulture)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' All queries in this class run through the stored database. The shared entry points
        ''' dispose it in Finally, so an instance they create is not usable after they return.
        ''' </summary>
        Public Sub New(db As Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Function EscapeSqlText(Value As String) As String
            Return Replace(Value, "'", "''")
        End Function

        ''' <summary>
        ''' Returns "" for a missing column or DBNull, so callers never have to check for null.
        ''' </summary>
        Private Shared Function GetStringValue(Row As DataRow, ColumnName As String) As String
            If (Row.Table.Columns.Contains(ColumnName) AndAlso IsDBNull(Row(ColumnName)) = False) Then Return Row(ColumnName).ToString()
            Return ""
        End Function

        ''' <summary>
        ''' CType converts the boxed value; a missing column or DBNull yields 0.
        ''' </summary>
        Private Shared Function GetIntegerValue(Row As DataRow, ColumnName As String) As Integer
            If (Row.Table.Columns.Contains(ColumnName) AndAlso IsDBNull(Row(ColumnName)) = False) Then Return CType(Row(ColumnName), Integer)
            Return 0
        End Function

    End Class
End Class
