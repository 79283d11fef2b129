Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports quadelio

''' <summary>Warehouse, items and receipt labels. Keys: Artikel, Lieferanten, Kategorie, printers, templates 9400-9499; Lager "T9…"; devices "T9-…".</summary>
Public Class WarehouseTests
    Inherits OneDatabasePerCall

    ''' <summary>
    ''' User name passed through to every Warehouse and Items call that takes a user argument; no
    ''' assertion depends on its value.
    ''' </summary>
    Private Const U As String = "T9-User"
    ''' <summary>
    ''' Label output folder shared by the file printers 9401 and 9404, whose HostNameOrPath is
    ''' printer.prn inside it, and by the TCP test, which has the label program write into its "tcp"
    ''' subfolder.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "T9-labels")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this cleanup and seeding runs before every
    ''' test, and rows with keys 9400-9499 or the T9 prefixes always start from the same state.
    ''' </summary>
    Public Sub New()
        ' Deleting recursively and recreating the folder means a file found later can only come
        ' from the current test; the refusal test relies on this when it asserts that printer.prn
        ' does not exist.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        ' This path is inserted as HostNameOrPath of printers 9401 and 9404, so both write to the
        ' same file.
        Dim file As String = Path.Combine(Folder, "printer.prn")
        ' Child tables (movements, price list, inventory, locations) are cleared before Artikel,
        ' and Artikel before Kategorie and Lieferanten. The seed has three items: 9400 is stocked,
        ' with an EAN, purchase price 4.5 and BewertungsEk 0. 9401 is a no-stock item (keinLager
        ' 1). 9402 has valuation price 7.25. Printer 9401 is stored as lowercase 'unc'/'t9zpl',
        ' yet the file test expects it to use the T9ZPL template. Templates 9400 (version 2) and
        ' 9401 (version 1) compete for Lagerzugang/T9ZPL.
        Execute("DELETE FROM Lagerbewegungen WHERE ArtikelID BETWEEN 9400 AND 9499",
                "DELETE FROM Artikelpreisliste WHERE ArtikelID BETWEEN 9400 AND 9499",
                "DELETE FROM Inventurliste WHERE ArtikelID BETWEEN 9400 AND 9499",
                "DELETE FROM ArtikelLagerstellen WHERE ArtikelID BETWEEN 9400 AND 9499",
                "DELETE FROM Artikel WHERE ID BETWEEN 9400 AND 9499",
                "DELETE FROM Kategorie WHERE KategorieNr BETWEEN 9400 AND 9499",
                "DELETE FROM Lieferanten WHERE LieferantenNr BETWEEN 9400 AND 9499",
                "DELETE FROM Lager WHERE LagerNr LIKE 'T9%'",
                "DELETE FROM MDELabelPrinters WHERE ID BETWEEN 9400 AND 9499",
                "DELETE FROM MDELabelPrinterDeviceMap WHERE DeviceID LIKE 'T9-%'",
                "DELETE FROM MDELabelTemplates WHERE ID BETWEEN 9400 AND 9499",
                "DELETE FROM MDELabelPrintLog WHERE PrinterID BETWEEN 9400 AND 9499",
                "INSERT INTO Kategorie VALUES (9400, 'T9 Kleinteile')",
                "INSERT INTO Lieferanten (LieferantenNr, Lieferantenname) VALUES (9400, 'T9 Lieferant')",
                "INSERT INTO Lager VALUES ('T9L1', 'T9 Hauptlager')",
                "INSERT INTO Artikel (ID, ArtikelNr, Artikelbez, EANCode, Mengeneinheit, Kategorie, Einkaufspreis, BewertungsEk, keinLager) VALUES " &
                "(9400, 'T9-0001', 'T9 Schraube', '4000000094001', 'Stk', 9400, 4.5, 0, 0), (9401, 'T9-0002', 'T9 Service', NULL, 'Std', 9400, 0, 0, 1), " &
                "(9402, 'T9-0003', 'T9 Mutter', NULL, 'Stk', 9400, 1, 7.25, 0)",
                "INSERT INTO ArtikelLagerstellen VALUES (9400, 'T9L1', 'R1-F2', 5, 10)",
                "INSERT INTO MDELabelPrinters (ID, DisplayName, TargetType, HostNameOrPath, PrinterLanguage, IsActive) VALUES " &
                "(9400, 'T9 TCP', 'TCP', '127.0.0.1', 'T9ZPL', 1), (9401, 'T9 Datei', 'unc', '" & file & "', 't9zpl', 1), " &
                "(9402, 'T9 Inaktiv', 'TCP', '127.0.0.1', 'T9ZPL', 0), (9403, 'T9 Ohne Vorlage', 'TCP', '127.0.0.1', 'T9NONE', 1), " &
                "(9404, 'T9 Falsche Vorlage', 'UNC', '" & file & "', 'T9BAD', 1)",
                "INSERT INTO MDELabelPrinterDeviceMap (PrinterID, DeviceID, IsActive, IsDefault) VALUES (9401, 'T9-DEV1', 1, 1), (9402, 'T9-DEV1', 1, 0)",
                "INSERT INTO MDELabelTemplates (ID, TemplateType, PrinterLanguage, IsActive, VersionNo, TemplateJson) VALUES " &
                "(9400, 'Lagerzugang', 'T9ZPL', 1, 2, '{""raw"": ""^XA^FD{{ArtikelNr}}|{{ArtikelMatchcode}}|{{ArtikelBezeichnung}}|{{LieferantenNr}}|{{Lieferant}}|{{Lagerstelle}}|{{Menge}}|{{EPreis}}|{{ReceiptPositionID}}|{{Datum}}^FS^XZ""}'), " &
                "(9401, 'Lagerzugang', 'T9ZPL', 1, 1, '{""raw"": ""old {{ArtikelNr}}""}'), " &
                "(9402, 'Lagerzugang', 'T9BAD', 1, 1, '{""raw"": ""^XA{{ArtikelNr}} {{Gewicht}}^XZ""}')")
    End Sub

    ''' <summary>
    ''' Each call gets a fresh Database from Db(), which records it for disposal after the test, so
    ''' every request runs on its own connection.
    ''' </summary>
    Private Function Wh() As WorkshopERP.Warehouse
        Return New WorkshopERP.Warehouse(Db())
    End Function

    ''' <summary>
    ''' Same pattern as Wh: one new Database per Items instance, disposed with the test.
    ''' </summary>
    Private Function Items() As WorkshopERP.Items
        Return New WorkshopERP.Items(Db())
    End Function

    ''' <summary>Movements (Bewegart, Menge, E-Preis, day) of item 9400 at T9L1.</summary>
    Private Shared Sub Movements(ParamArray rows As Double()())
        ' Each row is {Bewegart, Menge, E-Preis, day}, always for item 9400, supplier 9400 and
        ' store T9L1. InvariantCulture keeps 4.2 as "4.2" even inside InGerman, and {3:00} pads
        ' the day, e.g. 3 becomes '2024-01-03'.
        For Each r As Double() In rows
            ' The Cast is needed because a Double() does not convert to Object(), so passing it
            ' directly would bind as a single format argument and {1} onward would fail.
            Execute(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "INSERT INTO Lagerbewegungen (Bewegart, ArtikelID, LieferantenID, Menge, [E-Preis], Lagerstelle, Datum) VALUES ({0}, 9400, 9400, {1}, {2}, 'T9L1', '2024-01-{3:00}')", r.Cast(Of Object).ToArray()))
        Next
    End Sub

    ''' <summary>
    ''' Books 12.5 units of item 9400 from supplier 9400 at 4.2 into T9L1. 660 is the success code,
    ''' and Identity is the new Lagerbewegungen ID, which later queries and PrintReceiptLabel use as
    ''' the receipt position.
    ''' </summary>
    Private Function Receipt() As Long
        Dim r = Wh().CreateReceiptPosition(9400, 9400, 12.5, 4.2, "T9L1", U)
        Assert.Equal(660, r.MessageID)
        Return r.Identity
    End Function

    ''' <summary>
    ''' Expected output of template 9400 for a Receipt() booking. ArtikelNr fills both the ArtikelNr
    ''' and ArtikelMatchcode slots, Menge formats as "12.5" under "0.##", EPreis as "4.20" under
    ''' "0.00", and the date is today's, so the receipt must be booked on the day the test runs.
    ''' </summary>
    Private Function Label(id As Long) As String
        Return "^XA^FDT9-0001|T9-0001|T9 Schraube|9400|T9 Lieferant|T9L1|" & 12.5.ToString("0.##") & "|" & 4.2.ToString("0.00") & "|" & id & "|" & Today.ToString("dd.MM.yyyy") & "^FS^XZ"
    End Function

    <Fact>
    Public Sub GetLabelPrintersListsTheDevicesMappedPrintersElseAllActive()
        ' Element 0 of the result is a status entry carrying the MessageID, and printers follow
        ' from index 1. T9-DEV1 is mapped to 9401 and 9402, but only 9401 comes back because 9402
        ' is inactive.
        Dim mapped = Wh().GetLabelPrinters("T9-DEV1")
        Assert.Equal(663, mapped(0).MessageID)
        Assert.Equal({9401}, mapped.Skip(1).Select(Function(p) p.PrinterID))
        ' An unmapped device falls back to all active printers. Contains is used because active
        ' printers outside this test's keys may also be listed.
        Dim all = Wh().GetLabelPrinters("T9-NONE").Select(Function(p) p.PrinterID).ToList()
        Assert.Contains(9400, all)
        Assert.Contains(9403, all)
        Assert.DoesNotContain(9402, all)
    End Sub

    <Fact>
    Public Sub PrintReceiptLabelSendsTheFilledLabelToATcpPrinter()
        ' Binding to port 0 lets the OS pick a free port. The listener is stopped again so the
        ' label program can bind that port itself.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Points TCP printer 9400 at that local port; the seeded host is 127.0.0.1.
        Execute("UPDATE MDELabelPrinters SET Port = " & port & " WHERE ID = 9400")
        Dim labels As String = Path.Combine(Folder, "tcp")
        ' Runs labelprinter.exe under mono with the port and output folder. Standard output is
        ' redirected so the test can wait on it.
        Dim printer As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "labelprinter.exe"), port, labels)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' Blocks until the program writes its first line. Without this wait, PrintReceiptLabel
            ' could connect before anything is listening.
            printer.StandardOutput.ReadLine()
            Dim id As Long = Receipt()
            ' Requests 2 copies; 665 is the print success code.
            Dim r = Wh().PrintReceiptLabel(CInt(id), 9400, 2, "T9-DEV1")
            Assert.Equal(665, r.MessageID)
            Dim files As String() = {}
            ' Polls up to 50 times at 100 ms (about 5 s), because the separate process writes its
            ' files after the send returns. Two copies are expected to arrive as two .prn files.
            For i As Integer = 1 To 50
                files = Directory.GetFiles(labels, "*.prn")
                If files.Length >= 2 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(2, files.Length)
            Assert.All(files, Sub(f) Assert.Equal(Label(id), File.ReadAllText(f)))
            ' The job is logged as a single row with Copies = 2, not one row per copy, and records
            ' the device and receipt position.
            Assert.Equal(1L, Convert.ToInt64(Value("SELECT COUNT(*) FROM MDELabelPrintLog WHERE PrinterID = 9400 AND IsSuccessful = 1 AND Copies = 2 AND DeviceID = 'T9-DEV1' AND ReceiptPositionID = " & id)))
        Finally
            ' Killing the process in Finally stops it from outliving a failed assertion and
            ' keeping the port or folder busy.
            printer.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub PrintReceiptLabelWritesTheNewestTemplateToAFilePath()
        ' The file printer receives template 9400 (VersionNo 2) rather than 9401's "old" text, so
        ' the highest version wins among active templates of the same type and language.
        Dim id As Long = Receipt()
        Assert.Equal(665, Wh().PrintReceiptLabel(CInt(id), 9401, 1, "T9-DEV1").MessageID)
        Assert.Equal(Label(id), File.ReadAllText(Path.Combine(Folder, "printer.prn")))
    End Sub

    <Fact>
    Public Sub PrintReceiptLabelRefusesAndLogsEachRefusal()
        ' PrintReceiptLabel takes an Integer receipt position ID.
        Dim id As Integer = CInt(Receipt())
        Dim w = Wh()
        ' 9499 has no printer row and 9402 exists but is inactive; both get the same refusal text.
        Assert.Equal("Label printer not found or inactive", w.PrintReceiptLabel(id, 9499, 1, "T9-DEV1").Message)
        Assert.Equal("Label printer not found or inactive", w.PrintReceiptLabel(id, 9402, 1, "T9-DEV1").Message)
        ' 9403 is active, but its language T9NONE has no template; the message names the template
        ' type and language.
        Assert.Equal("No active label template found for Lagerzugang/T9NONE", w.PrintReceiptLabel(id, 9403, 1, "T9-DEV1").Message)
        ' The allowed copy range is 1 to 100 inclusive; 0 and 101 are the first values outside it.
        Assert.Equal("Copies must be between 1 and 100", w.PrintReceiptLabel(id, 9401, 0, "T9-DEV1").Message)
        Assert.Equal("Copies must be between 1 and 100", w.PrintReceiptLabel(id, 9401, 101, "T9-DEV1").Message)
        ' Adding 100000 gives an ID with no Lagerbewegungen row behind it.
        Assert.Equal("Receipt position not found", w.PrintReceiptLabel(id + 100000, 9401, 1, "T9-DEV1").Message)
        ' An unknown placeholder ({{Gewicht}}) fails the render; nothing is written.
        Dim r = w.PrintReceiptLabel(id, 9404, 1, "T9-DEV1")
        Assert.Equal(-1, r.MessageID)
        Assert.Equal("Label template contains unsupported placeholders", r.Message)
        ' The earlier refusals for printer 9401 also never reached the file; otherwise printer.prn
        ' would exist here.
        Assert.False(File.Exists(Path.Combine(Folder, "printer.prn")))
        ' Seven refusals above, each logged with IsSuccessful = 0: unknown printer, inactive
        ' printer, no template, 0 copies, 101 copies, unknown receipt and bad placeholder. The
        ' refusal for 9499 falls inside the counted range, and the constructor cleared the log, so
        ' the count starts at 0.
        Assert.Equal(7L, Convert.ToInt64(Value("SELECT COUNT(*) FROM MDELabelPrintLog WHERE PrinterID BETWEEN 9400 AND 9499 AND IsSuccessful = 0")))
    End Sub

    <Fact>
    Public Sub CreateReceiptPositionBooksAMovementAndTheSupplierPrice()
        Dim id As Long = Receipt()
        ' Identity from Receipt() is the movement row's ID.
        Dim row As DataRow = Db().FillDataTable("SELECT * FROM Lagerbewegungen WHERE ID = " & id).Rows(0)
        ' A receipt is Bewegart 1 and carries both the item and the supplier.
        Assert.Equal({1, 9400, 9400}, {CInt(row("Bewegart")), CInt(row("ArtikelID")), CInt(row("LieferantenID"))})
        Assert.Equal({12.5D, 4.2D}, {CDec(row("Menge")), CDec(row("E-Preis"))})
        ' Booking the receipt also stores its unit price 4.2 as the supplier's LEK for that item.
        Assert.Equal(4.2D, CDec(Value("SELECT LEK FROM Artikelpreisliste WHERE ArtikelID = 9400 AND LieferantenID = 9400")))
        ' A no-stock item books nothing.
        Dim refused = Wh().CreateReceiptPosition(9401, 9400, 1, 1, "T9L1", U)
        Assert.False(refused.IsSuccessful)
        Assert.Equal(0L, Convert.ToInt64(Value("SELECT COUNT(*) FROM Lagerbewegungen WHERE ArtikelID = 9401")))
    End Sub

    <Fact>
    Public Sub DeleteReceiptPositionDeletesOnlyAReceipt()
        Dim id As Long = Receipt()
        ' Adds an issue (Bewegart 3) of 1 unit on day 2 next to the receipt.
        Movements({3, 1, 0, 2})
        Dim issue As Integer = CInt(Value("SELECT ID FROM Lagerbewegungen WHERE ArtikelID = 9400 AND Bewegart = 3"))
        Assert.Equal(662, Wh().DeleteReceiptPosition(CInt(id), U).MessageID)
        ' The return value of this call is not checked; only the survival of the issue row is
        ' asserted.
        Wh().DeleteReceiptPosition(issue, U)
        ' After both deletes, only the issue row remains for item 9400.
        Assert.Equal({CLng(issue)}, Db().FillDataTable("SELECT ID FROM Lagerbewegungen WHERE ArtikelID = 9400").Rows.Cast(Of DataRow).Select(Function(r) Convert.ToInt64(r(0))))
    End Sub

    <Fact>
    Public Sub GetItemStockCountsReceiptsInAndIssuesOut()
        ' Bewegart 1 and 2 add, 3 and 4 remove.
        Movements({1, 10, 5, 1}, {2, 2, 0, 2}, {3, 3, 5, 3}, {4, 1, 0, 4})
        ' 10 + 2 − 3 − 1 = 8; prices and days play no part in the stock.
        Assert.Equal(8.0, Wh().GetItemStock(9400, "T9L1"))
        ' A store with no movements yields 0 rather than an error.
        Assert.Equal(0.0, Wh().GetItemStock(9400, "T9L2"))
    End Sub

    <Fact>
    Public Sub GetItemBEKTakesTheValuationPriceElseTheMovingAverage()
        ' Item 9402's BewertungsEk of 7.25 is returned directly. Item 9400 has BewertungsEk 0, so
        ' its value comes from movements, and its Einkaufspreis of 4.5 plays no part in the
        ' result.
        Assert.Equal(7.25, Wh().GetItemBEK(9402))
        ' In 10 at 5.00, out 4, in 6 at 6.00: (6 x 5.00 + 36.00) / 12 = 5.50, not the plain receipt average 5.375.
        ' The unpriced receipt (Bewegart 2 at 0) does not count.
        Movements({1, 10, 5, 1}, {3, 4, 5, 2}, {2, 50, 0, 3}, {1, 6, 6, 4})
        Assert.Equal(5.5, Wh().GetItemBEK(9400))
    End Sub

    <Fact>
    Public Sub GetItemStockPositionsListsTheItemsLocations()
        ' Element 0 is the status entry, followed by the single seeded ArtikelLagerstellen row
        ' joined with Lager for its Kurzbezeichnung.
        Dim p = Wh().GetItemStockPositions(9400, U)
        Assert.Equal(2, p.Length)
        Assert.Equal({"T9L1", "T9 Hauptlager", "R1-F2"}, {p(1).Lagerstelle, p(1).Kurzbezeichnung, p(1).Lagerplatz})
        ' Mindestmenge 5 and Mindestbestellmenge 10 come straight from the seeded location row.
        Assert.Equal({5.0, 10.0}, {p(1).Mindestmenge, p(1).Mindestbestellmenge})
        ' Item 9401 has no storage location, so element 0 carries 664.
        Assert.Equal(664, Wh().GetItemStockPositions(9401, U)(0).MessageID)
    End Sub

    <Fact>
    Public Sub InventoryPositionIsCreatedUpdatedAndDeleted()
        ' Stock of 10 in T9L1 before the count is recorded.
        Movements({1, 10, 5, 1})
        Dim warehouse = Wh()
        Dim otherRequest As New WorkshopERP.Warehouse(TestDatabase.Ended())
        ' Under de-DE (decimal comma, day.month.year), the queries that follow check that 9.5 is
        ' stored as 9.5 and the date as February 1.
        InGerman(Sub() Assert.Equal(660, warehouse.CreateInventoryPosition(9400, "T9L1", 9.5, #2024-02-01#, U).MessageID))
        Dim created As DataRow = Db().FillDataTable("SELECT IstBestand, Datum FROM Inventurliste WHERE ArtikelID = 9400 AND Lagerstelle = 'T9L1'").Rows(0)
        Assert.Equal(9.5D, CDec(created(0)))
        Assert.Equal(#2024-02-01#, CDate(created(1)))
        ' An update replaces both the counted quantity and the date; 661 is the update code.
        Assert.Equal(661, warehouse.UpdateInventoryPosition(9400, "T9L1", 11.25, #2024-02-03#, U).MessageID)
        Dim row As DataRow = Db().FillDataTable("SELECT IstBestand, Datum FROM Inventurliste WHERE ArtikelID = 9400").Rows(0)
        Assert.Equal(11.25D, CDec(row(0)))
        Assert.Equal(#2024-02-03#, CDate(row(1)))
        ' 662 is the delete code, the same one DeleteReceiptPosition returns.
        Assert.Equal(662, Wh().DeleteInventoryPosition(9400, "T9L1", U).MessageID)
        Assert.Equal(0L, Convert.ToInt64(Value("SELECT COUNT(*) FROM Inventurliste WHERE ArtikelID = 9400")))
    End Sub

    <Fact>
    Public Sub GetItemInventoryListSetsTheCountAgainstTheStock()
        ' 10 in and 3 out leave a stock of 7.
        Movements({1, 10, 5, 1}, {3, 3, 5, 2})
        Wh().CreateInventoryPosition(9400, "T9L1", 6.5, #2024-02-01#, U)
        Dim list = Wh().GetItemInventoryList(U, 9400)
        Assert.Equal(2, list.Length)
        Dim i = list(1)
        Assert.Equal({"T9-0001", "T9 Kleinteile", "T9L1", "R1-F2"}, {i.ArtikelNr, i.Kategorie, i.Lagerstelle, i.Lagerplatz})
        ' Differenz is the count minus the stock: 6.5 − 7 = −0.5.
        Assert.Equal({10.0, 3.0, 7.0, 6.5, -0.5}, {i.Zugang, i.Abgang, i.Bestand, i.IstBestand, i.Differenz})
        ' Datum is the date of the inventory count, not of a movement.
        Assert.Equal(#2024-02-01#, i.Datum)
    End Sub

    <Fact>
    Public Sub GetStockInventoryListFiltersByItemAndLocation()
        Movements({1, 10, 5, 1}, {3, 4, 5, 2})
        ' An item 9402 receipt in store T9L2 with no price or date; the filtered call must skip it
        ' and the unfiltered one must list it.
        Execute("INSERT INTO Lagerbewegungen (Bewegart, ArtikelID, Menge, Lagerstelle) VALUES (1, 9402, 3, 'T9L2')")
        Dim s = Wh().GetStockInventoryList(U, 9400, "T9L1")
        Assert.Equal(2, s.Length)
        Assert.Equal({"T9-0001", "T9 Schraube", "Stk", "R1-F2"}, {s(1).ArtikelNr, s(1).Artikelbez, s(1).Mengeneinheit, s(1).Lagerplatz})
        ' tempBEK is 5.0, the price of the only receipt. Zugang 10 minus Abgang 4 gives Bestand 6.
        Assert.Equal({5.0, 10.0, 4.0, 6.0}, {s(1).tempBEK, s(1).Zugang, s(1).Abgang, s(1).Bestand})
        ' Narrowed to this test's items, the unfiltered list has one row per item and store: 9400
        ' in T9L1, then 9402 in T9L2. Item 9401 has no movements and does not appear.
        Assert.Equal({"T9L1", "T9L2"}, Wh().GetStockInventoryList(U).Where(Function(x) x.ArtikelID >= 9400 AndAlso x.ArtikelID <= 9499).Select(Function(x) x.Lagerstelle))
    End Sub

    <Fact>
    Public Sub GetMasterDataIDReadsTheItemWithItsLastPurchase()
        ' Receipts on day 1 at 5 and day 3 at 5.5, then an issue on day 4. The last purchase is
        ' the day-3 receipt, so the later issue is ignored.
        Movements({1, 10, 5, 1}, {1, 2, 5.5, 3}, {3, 4, 5, 4})
        Dim m = Items().GetMasterDataID("9400", U)
        Assert.Equal(650, m.MessageID)
        ' Kategorie comes back as the category number "9400", while GetItemInventoryList gives the
        ' name. LetzterLieferant is supplier 9400's name, since Movements books that supplier.
        Assert.Equal({"T9-0001", "T9 Schraube", "9400", "4000000094001", "T9 Lieferant"}, {m.ArtikelNr, m.Artikelbez, m.Kategorie, m.EANCode, m.LetzterLieferant})
        ' Einkaufspreis is the item's own 4.5; LetzterEK is the 5.5 of the latest receipt.
        Assert.Equal({4.5, 5.5}, {m.Einkaufspreis, m.LetzterEK})
        Assert.Equal(#2024-01-03#, m.LetzterEKDatum)
        Assert.False(m.keinLager)
    End Sub

    <Fact>
    Public Sub GetMasterDataIDTakesTenOrMoreCharactersAsAnEAN()
        ' Gives item 9402 an EAN that exists only in the supplier price list.
        Execute("INSERT INTO Artikelpreisliste (ArtikelID, LieferantenID, EANCode) VALUES (9402, 9400, '4000000094025')")
        ' An input of 10 or more characters is looked up as an EAN, found either on the item
        ' itself or in the price list.
        Assert.Equal(9400, Items().GetMasterDataID("4000000094001", U).ArtikelID)
        Assert.Equal(9402, Items().GetMasterDataID("4000000094025", U).ArtikelID)
        ' "000009400" has 9 characters, so it is read as the ID 9400. "0000009400" has 10, so it
        ' is treated as an EAN, matches nothing, and returns 651.
        Assert.Equal(9400, Items().GetMasterDataID("000009400", U).ArtikelID)
        Assert.Equal(651, Items().GetMasterDataID("0000009400", U).MessageID)
    End Sub

    <Fact>
    Public Sub GetMasterDataMatchcodeFindsItemsByTextAndCategory()
        ' Gives item 9402 a supplier order number to search by.
        Execute("INSERT INTO Artikelpreisliste (ArtikelID, LieferantenID, BestellNr) VALUES (9402, 9400, 'T9-BEST-77')")
        Dim m = Items().GetMasterDataMatchcode("T9 Schr", U)
        Assert.Equal(652, m(0).MessageID)
        ' "T9 Schr" matches only item 9400's description, and the result carries the category
        ' name.
        Assert.Equal({"T9-0001|T9 Kleinteile"}, m.Skip(1).Select(Function(x) x.ArtikelNr & "|" & x.Kategorie))
        ' A partial order number from the price list also finds its item.
        Assert.Equal(9402, Items().GetMasterDataMatchcode("BEST-77", U)(1).ArtikelID)
    End Sub

    <Fact>
    Public Sub GetStockDataListsTheStores()
        Dim s = Items().GetStockData(U)
        ' 652 is the same success code the matchcode search returns.
        Assert.Equal(652, s(0).MessageID)
        ' Contains is used because other stores exist in the database.
        Assert.Contains(s, Function(x) x.LagerNr = "T9L1" AndAlso x.Kurzbezeichnung = "T9 Hauptlager")
    End Sub

    <Fact>
    Public Sub CheckNoStockItemReadsKeinLager()
        ' Reads the keinLager flag seeded as 1 for 9401 and 0 for 9400.
        Assert.True(Items().CheckNoStockItem(9401))
        Assert.False(Items().CheckNoStockItem(9400))
    End Sub

    <Fact>
    Public Sub UpdateSupplierPricelistInsertsThenUpdates()
        ' The constructor removed every price-list row for item 9400, so the first call inserts
        ' (654) and the second updates (655), leaving the latest price.
        Assert.Equal(654, Items().UpdateSupplierPricelist(9400, 9400, 3.1, U).MessageID)
        Assert.Equal(655, Items().UpdateSupplierPricelist(9400, 9400, 3.4, U).MessageID)
        Assert.Equal(3.4D, CDec(Value("SELECT LEK FROM Artikelpreisliste WHERE ArtikelID = 9400 AND LieferantenID = 9400")))
    End Sub
End Class
