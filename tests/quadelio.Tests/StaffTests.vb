Imports System.IO
Imports Xunit
Imports quadelio

''' <summary>Staff.vb: departure controls, driving-licence checks, staff master data. Keys 9300-9399, RFID "T7…".</summary>
Public Class StaffTests
    Inherits OneDatabasePerCall

    ''' <summary>
    ''' Staff row 9300 and the Berechtigungen cleanup use this name as Anmeldename.
    ''' </summary>
    Private Const User As String = "9300 - Staff Test"
    ''' <summary>
    ''' Parameter 8003 points here, and departure-control documents are written to this folder.
    ''' </summary>
    Private ReadOnly docFolder As String = Path.Combine(Path.GetTempPath(), "staff8003")
    ''' <summary>
    ''' Parameter 8007 points here, and driving-licence CSV files land in this folder.
    ''' </summary>
    Private ReadOnly csvFolder As String = Path.Combine(Path.GetTempPath(), "staff8007")

    Public Sub New()
        For Each folder As String In {docFolder, csvFolder}
            ' Each test starts with empty folders. Recursive delete removes files left by earlier
            ' runs.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
        Next
        TestDatabase.Execute(
            "DELETE FROM AbfahrtskontrolleDokumente WHERE PersonalID BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrollePositionen WHERE AbfahrtskontrolleAufgabeID BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrolleKopf WHERE KFZNr BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrolleVorlagenZuordnung WHERE KFZNr BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrolleVorlageAufgaben WHERE AbfahrtskontrolleVorlageID BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrolleVorlagen WHERE ID BETWEEN 9300 AND 9399",
            "DELETE FROM AbfahrtskontrolleAufgaben WHERE ID BETWEEN 9300 AND 9399",
            "DELETE FROM PersonalFahrzeugZuordnung WHERE PersonalNr BETWEEN 9300 AND 9399",
            "DELETE FROM PersonalRFIDFührerschein WHERE RFIDFührerschein LIKE 'T7%' OR PersonalNr BETWEEN 9300 AND 9399",
            "DELETE FROM PersonalFührerscheinkontrollen WHERE PersonalNr BETWEEN 9300 AND 9399",
            "DELETE FROM Personal WHERE ID BETWEEN 9300 AND 9399",
            "DELETE FROM Fahrzeuge WHERE KFZNr BETWEEN 9300 AND 9399",
            "DELETE FROM Parameter WHERE ParameterNr IN (8003, 8007)",
            "DELETE FROM Berechtigungen WHERE Anmeldename='" & User & "'",
            "INSERT INTO Parameter (ParameterNr, Aktiviert, Text) VALUES (8003, 1, '" & docFolder & "'), (8007, 1, '" & csvFolder & "')",
            "INSERT INTO Personal (ID, FahrerNr, FahrerName, Fahrer, Bearbeiter, Aktuell, Personalkarte, AWSatz, Versicherungsnummer) VALUES " &
                "(9300, 'F9300', 'Fahrer Aktiv', 1, 0, 0, 'Fahrer', 45.50, 'A-9300'), (9301, 'B9301', 'Bearbeiter', 0, 1, 0, NULL, NULL, NULL), " &
                "(9302, 'F9302', 'Fahrer Ehemalig', 1, 0, 1, NULL, NULL, NULL)",
            "INSERT INTO Fahrzeuge (KFZNr, Kennzeichen, Kilometerstand, LauflEinheit) VALUES (9300, 'T-ST 9300', 12400, 1), (9301, 'T-ST 9301', 0, 2)",
            "INSERT INTO AbfahrtskontrolleAufgaben (ID, Kurzbezeichnung, Beschreibung, Priorität, Pflicht, IstMangel) VALUES " &
                "(9300, 'Licht', 'Beleuchtung prüfen', '1', 1, 0), (9301, 'Reifen', 'Reifendruck', '2', 0, 1)",
            "INSERT INTO AbfahrtskontrolleVorlagen (ID, Kurzbezeichnung) VALUES (9300, 'LKW')",
            "INSERT INTO AbfahrtskontrolleVorlageAufgaben (AbfahrtskontrolleVorlageID, AbfahrtskontrolleAufgabeID, Reihenfolge) VALUES (9300, 9300, 2), (9300, 9301, 1)",
            "INSERT INTO AbfahrtskontrolleVorlagenZuordnung (KFZNr, AbfahrtskontrolleVorlagenID) VALUES (9300, 9300)",
            "INSERT INTO PersonalRFIDFührerschein (PersonalNr, RFIDFührerschein, Intervall) VALUES (9300, 'T7001', 90), (9302, 'T7002', 90), (9301, 'T7003', 30)")
    End Sub

    Private Function NewControl(erledigt As Boolean, Optional kfzNr As Integer = 9300) As Integer
        ' Fixed time, place, coordinates and a mileage of 12345.6 for driver 9300. The caller
        ' chooses whether the control is done and which vehicle it is for.
        Dim created = New Staff.DepartureControl(Db()).CreateDepartureControl(9300, kfzNr, #5/1/2024 7:30:00 AM#, "Hof", 8.6821, 50.1109, "Abfahrt", 12345.6, erledigt, Nothing, 9300, Nothing, User, "DEV9300")
        Assert.Equal(300, created.MessageID)
        ' Identity carries the new control's ID.
        Return CInt(created.Identity)
    End Function

    <Fact>
    Public Sub PatternListGivesTheTasksOfTheVehiclesTemplateInOrder()
        Dim list = New Staff.DepartureControl(Db()).GetPatternList(9300, User)
        ' The list is a head entry plus the two tasks of vehicle 9300's template.
        Assert.Equal(3, list.Length)
        ' Reihenfolge 1 puts task 9301 before task 9300.
        Assert.Equal({303, 9301, 9300}, {list(0).MessageID, list(1).AufgabeID, list(2).AufgabeID})
        Assert.Equal("LKW", list(1).VorlageKurzbezeichnung)
        Assert.True(list(1).AufgabeIstMangel And Not list(1).AufgabePflicht And list(2).AufgabePflicht)
        ' Vehicle 9301 has no template and gets 304.
        Assert.Equal(304, New Staff.DepartureControl(Db()).GetPatternList(9301, User)(0).MessageID)
    End Sub

    <Fact>
    Public Sub CreatedDepartureControlIsFoundWithDriverAndVehicle()
        Dim id As Integer = NewControl(False)
        Dim controls As New Staff.DepartureControl(Db())
        Dim otherRequest As New Staff.DepartureControl(TestDatabase.Ended())
        Dim details = controls.GetDetails(id, User)
        Assert.Equal(307, details.MessageID)
        Assert.Equal({"F9300", "Fahrer Aktiv", "T-ST 9300", "km", "Hof"}, {details.FahrerNr, details.FahrerName, details.Kennzeichen, details.LauflFormat, details.Kontrollort})
        ' The mileage 12345.6 comes back as 12346. Fahrleistung is the vehicle's own
        ' Kilometerstand of 12400.
        Assert.Equal({9300, 12346, 1, 12400}, {details.KFZNr, details.Kilometerstand, details.LauflEinheit, details.Fahrleistung})
        Assert.Equal(#5/1/2024 7:30:00 AM#, details.Kontrolldatum)
        Assert.Equal(8.6821, details.Longitude)
        Assert.False(details.Erledigt)
        ' The control was created open with no done date, and reads back as Date.MinValue.
        Assert.Equal(Date.MinValue, details.ErledigtDatum)
        Dim missing = controls.GetDetails(id + 1000, User)
        ' An unknown ID gives 308 and IsSuccessful False.
        Assert.Equal(308, missing.MessageID)
        Assert.False(missing.IsSuccessful)
    End Sub

    <Fact>
    Public Sub UpdateDepartureControlClosesIt()
        Dim id As Integer = NewControl(False)
        ' Under a decimal-comma culture, as on a German server.
        InGerman(Sub() Assert.Equal(301, New Staff.DepartureControl(Db()).UpdateDepartureControl(id, 9300, 9300, #5/1/2024 7:30:00 AM#, "Depot", 8.5, 50.25, "Abfahrt", 12350, True, #5/1/2024 8:00:00 AM#, 9300, Nothing, User).MessageID))
        Dim details = New Staff.DepartureControl(Db()).GetDetails(id, User)
        Assert.True(details.Erledigt)
        Assert.Equal({#5/1/2024 7:30:00 AM#, #5/1/2024 8:00:00 AM#}, {details.Kontrolldatum, details.ErledigtDatum})
        Assert.Equal({"Depot", "12350", "50.25", "8.5"}, {details.Kontrollort, CStr(details.Kilometerstand), CStr(details.Latitude), CStr(details.Longitude)})
    End Sub

    <Fact>
    Public Sub ListFiltersOpenClosedVehicleDriverAndFromID()
        Dim openID As Integer = NewControl(False)
        Dim closedID As Integer = NewControl(True, 9301)
        Dim ids = Function(listOpen As Boolean, listClosed As Boolean, kfzNr As Integer, personalID As Integer, fromID As Integer)
                      Dim list = New Staff.DepartureControl(Db()).GetList("AbfahrtskontrolleID", User, listOpen, listClosed, kfzNr, personalID, fromID)
                      Assert.Equal(303, list(0).MessageID)
                      ' Only the two controls made here are kept, so other rows in the table do
                      ' not disturb the counts.
                      Return list.Skip(1).Select(Function(r) r.AbfahrtskontrolleID).Where(Function(i) i = openID OrElse i = closedID).ToArray()
                  End Function
        Assert.Equal({openID}, ids(True, False, 0, 0, 0))
        Assert.Equal({closedID}, ids(False, True, 0, 0, 0))
        Assert.Equal({closedID}, ids(False, False, 9301, 0, 0))
        Assert.Equal({openID, closedID}, ids(False, False, 0, 9300, 0))
        ' Setting fromID to closedID leaves openID out.
        Assert.Equal({closedID}, ids(False, False, 0, 0, closedID))
        ' Sorted by KFZNr and filtered only by driver. Both of driver 9300's controls appear, in
        ' vehicle order.
        Dim byKfz = New Staff.DepartureControl(Db()).GetList("KFZNr", User, PersonalID:=9300)
        Assert.Equal({9300, 9301}, byKfz.Skip(1).Select(Function(r) r.KFZNr).ToArray())
        Assert.Equal("Bh", byKfz(2).LauflFormat)
    End Sub

    <Fact>
    Public Sub PositionsAreCreatedUpdatedAndListedWithTheirTask()
        Dim id As Integer = NewControl(False)
        ' A control without positions yields only a 304 head entry.
        Assert.Equal(304, New Staff.DepartureControl(Db()).GetPositions(id, User)(0).MessageID)
        Dim created = New Staff.DepartureControl(Db()).CreatePosition(id, 9301, False, Nothing, False, "", 0, "", User)
        Assert.Equal(305, created.MessageID)
        Dim updated = New Staff.DepartureControl(Db()).UpdatePosition(CInt(created.Identity), True, #5/1/2024 7:45:00 AM#, True, "2,1 bar", 7, "links vorne", User)
        Assert.Equal(306, updated.MessageID)
        Dim list = New Staff.DepartureControl(Db()).GetPositions(id, User)
        Assert.Equal(2, list.Length)
        ' The listing joins the task, so AufgabeKurzbezeichnung and AufgabePflicht come from task
        ' 9301.
        Assert.Equal({CInt(created.Identity), id, 9301, 7}, {list(1).PositionID, list(1).AbfahrtskontrolleID, list(1).AufgabeID, list(1).MangelID})
        Assert.Equal({"Reifen", "2,1 bar", "links vorne"}, {list(1).AufgabeKurzbezeichnung, list(1).Zusatzangabe, list(1).Bemerkung})
        Assert.True(list(1).Erledigt And list(1).Ergebnis And Not list(1).AufgabePflicht)
        Assert.Equal(#5/1/2024 7:45:00 AM#, list(1).ErledigtDatum)
    End Sub

    <Fact>
    Public Sub DocumentsAreStoredInTheParameterFolderUpdatedListedAndDeleted()
        Dim id As Integer = NewControl(False)
        Dim content As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Abfahrt ok"))
        ' The content is decoded and written under its file name in parameter 8003's folder.
        Dim created = New Staff.DepartureControl(Db()).CreateDepartureControlDocument(id, "Foto", "dc9300.txt", 9300, #5/1/2024#, content, User)
        Assert.Equal(600, created.MessageID)
        Assert.Equal("Abfahrt ok", File.ReadAllText(Path.Combine(docFolder, "dc9300.txt")))
        Dim docID As Integer = CInt(created.Identity)
        Assert.Equal(-1, New Staff.DepartureControl(Db()).CreateDepartureControlDocument(id, "Foto", "..\dc9300.txt", 9300, #5/1/2024#, content, User).MessageID)
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "dc9300.txt")))
        Assert.Equal(601, New Staff.DepartureControl(Db()).UpdateDepartureControlDocument(docID, "Foto neu", 9301, #5/2/2024#, User).MessageID)
        ' ID 0 means listing by control ID. The documents are read back from disk as Base64.
        Dim list = New Staff.DepartureControl(Db()).GetDepartureControlDocuments(0, id, False, User)
        Assert.Equal(2, list.Length)
        ' PersonalName follows the updated PersonalID 9301.
        Assert.Equal({"Foto neu", "Bearbeiter", content}, {list(1).Bezeichnung, list(1).PersonalName, list(1).Base64Stream})
        Assert.Equal({docID, 9301}, {list(1).Identity, list(1).PersonalID})
        Assert.Equal(#5/2/2024#, list(1).Datum)
        ' A document without a date keeps none.
        Assert.Equal(601, New Staff.DepartureControl(Db()).UpdateDepartureControlDocument(docID, "Foto neu", 9301, Nothing, User).MessageID)
        Assert.Equal(1, Rows("SELECT ID FROM AbfahrtskontrolleDokumente WHERE Datum IS NULL AND ID=" & docID).Count)
        Assert.Equal(602, New Staff.DepartureControl(Db()).DeleteDepartureControlDocument(docID, User).MessageID)
        ' After deletion, a lookup by the document ID gives 604.
        Assert.Equal(604, New Staff.DepartureControl(Db()).GetDepartureControlDocuments(docID, 0, True, User)(0).MessageID)
    End Sub

    <Fact>
    Public Sub DriverLicenseCheckIsRecordedForTheTagsDriverWithItsDueDates()
        Dim checkedAt As Date = Today.AddDays(-10).AddHours(8)
        Dim result = New Staff.DriverLicenseControl(Db()).SendDriverLicenseCheck("T7001;" & Format(checkedAt, "yyyy-MM-dd") & ";08:00:00;DEV9300")
        Assert.Equal(200, result.MessageID)
        ' Due in 90 − 10 = 80 days. The next check is 90 days after the recorded one.
        Assert.Equal({9300, 90, 80}, {result.PersonalID, result.Intervall, result.FälligIn})
        Assert.Equal({"F9300", "Fahrer Aktiv"}, {result.FahrerNr, result.FahrerName})
        Assert.Equal({checkedAt, checkedAt.AddDays(90)}, {result.LetztePrüfung, result.NächstePrüfung})
        Using db As General.Database = TestDatabase.Open()
            Dim rows = db.FillDataTable("SELECT * FROM PersonalFührerscheinkontrollen WHERE PersonalNr=9300")
            Assert.Equal(1, rows.Rows.Count)
            ' The device from the CSV is recorded as the last accessing user.
            Assert.Equal("DEV9300", rows.Rows(0)("LetzterZugriff_Benutzer"))
        End Using
    End Sub

    <Fact>
    Public Sub DriverLicenseCheckRefusesUnknownOrFormerTagsAndCsvWithoutFourFields()
        Dim send = Function(csv As String) New Staff.DriverLicenseControl(Db()).SendDriverLicenseCheck(csv)
        ' An unknown tag gives 201, and the former driver's tag also gives 201.
        Assert.Equal(201, send("T7999;2024-05-01;08:00:00;DEV9300").MessageID)
        Assert.Equal(201, send("T7002;2024-05-01;08:00:00;DEV9300").MessageID)
        ' Three fields, or five because of a trailing semicolon, both give 202. An empty string to
        ' the file writer gives 202 as well.
        Assert.Equal(202, send("T7001;2024-05-01;08:00:00").MessageID)
        Assert.Equal(202, send("T7001;2024-05-01;08:00:00;DEV9300;").MessageID)
        Assert.Equal(202, New Staff.DriverLicenseControl(Db()).WriteFileDriverLicenseCheck("").MessageID)
        Assert.Empty(Directory.GetFiles(csvFolder))
        Using db As General.Database = TestDatabase.Open()
            ' None of the refused calls stored a check row.
            Assert.Equal(0, db.FillDataTable("SELECT * FROM PersonalFührerscheinkontrollen WHERE PersonalNr BETWEEN 9300 AND 9399").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DriverLicenseCsvIsWrittenIntoTheParameterFolder()
        Dim result = New Staff.DriverLicenseControl(Db()).WriteFileDriverLicenseCheck("T7001;2024-05-01;08:00:00;DEV9300")
        Assert.Equal(200, result.MessageID)
        ' Exactly one file, named RFID_*.CSV, holds the sent line unchanged.
        Dim written As String = Assert.Single(Directory.GetFiles(csvFolder, "RFID_*.CSV"))
        Assert.Equal("T7001;2024-05-01;08:00:00;DEV9300", File.ReadAllText(written).TrimEnd())
    End Sub

    <Fact>
    Public Sub DriverLicenseAnalysisFiltersByDeviceAndDriver()
        Assert.Equal(200, New Staff.DriverLicenseControl(Db()).SendDriverLicenseCheck("T7001;" & Format(Today, "yyyy-MM-dd") & ";07:00:00;DEV9300").MessageID)
        Dim analysis = Function(device As String, driver As Integer) New Staff.DriverLicenseControl(Db()).GetDriverLicenseAnalysis(device, driver, "", User)
        Dim byDevice = analysis("DEV9300", 0)
        Assert.Equal(203, byDevice(0).MessageID)
        ' Checked today, so FälligIn is the full interval of 90.
        Assert.Equal({9300, 90, 90}, {byDevice(1).PersonalID, byDevice(1).Intervall, byDevice(1).FälligIn})
        Dim never = analysis("", 9301)
        ' Driver 9301 was never checked: due in 0 with no last date.
        Assert.Equal({2, 9301, 30, 0}, {never.Length, never(1).PersonalID, never(1).Intervall, never(1).FälligIn})
        Assert.Equal(Date.MinValue, never(1).LetztePrüfung)
        ' A device and a driver with no check in common give 204.
        Assert.Equal(204, analysis("DEV9300", 9301)(0).MessageID)
        Dim all = analysis("", 0).Skip(1).Select(Function(r) r.PersonalID).Where(Function(i) i >= 9300 And i <= 9399).ToArray()
        ' 9302 is left out as a former driver. 9301 (due in 0) comes before 9300 (due in 90).
        Assert.Equal({9301, 9300}, all)
    End Sub

    <Fact>
    Public Sub MasterDataOfOneStaffMemberOrNotFound()
        Dim found = New Staff.MasterData(Db()).GetMasterData(9300, User)
        Assert.Equal(500, found.MessageID)
        ' PersonalNr comes from FahrerNr, Position from Personalkarte and Personalausweisnummer
        ' from Versicherungsnummer.
        Assert.Equal({"F9300", "Fahrer Aktiv", "Fahrer", "A-9300"}, {found.PersonalNr, found.PersonalName, found.Position, found.Personalausweisnummer})
        ' Read from the AWSatz column.
        Assert.Equal(45.5, found.Abrechnungssatz)
        Assert.True(found.Fahrer And Not found.Bearbeiter)
        Assert.Equal(501, New Staff.MasterData(Db()).GetMasterData(9399, User).MessageID)
    End Sub

    <Fact>
    Public Sub StaffListFiltersDriversUsersAndActiveOnes()
        Dim ids = Function(drivers As Boolean, users As Boolean, active As Boolean)
                      Dim list = New Staff.MasterData(Db()).GetList(User, drivers, users, active)
                      Assert.Equal(502, list(0).MessageID)
                      Return list.Skip(1).Select(Function(r) r.PersonalID).Where(Function(i) i >= 9300 And i <= 9399).ToArray()
                  End Function
        ' With no filter, all three rows appear.
        Assert.Equal({9300, 9301, 9302}, ids(False, False, False))
        ' The drivers filter keeps rows with Fahrer=1. The users filter keeps rows with
        ' Bearbeiter=1, and active drops 9302.
        Assert.Equal({9300, 9302}, ids(True, False, False))
        Assert.Equal({9300}, ids(True, False, True))
        Assert.Equal({9301}, ids(False, True, True))
        Assert.Equal({9300, 9301}, ids(False, False, True))
    End Sub

    <Fact>
    Public Sub CurrentAssignedVehiclesAreThoseAssignedNow()
        ' One assignment spans now. The other ended two days ago and must not be listed.
        TestDatabase.Execute("INSERT INTO PersonalFahrzeugZuordnung (PersonalNr, KFZNr, ZeitraumVon, ZeitraumBis) VALUES " &
            "(9300, 9300, NOW() - INTERVAL 1 DAY, NOW() + INTERVAL 1 DAY), (9300, 9301, NOW() - INTERVAL 9 DAY, NOW() - INTERVAL 2 DAY)")
        Dim list = New Staff.MasterData(Db()).CurrentAssignedVehicles(9300, User)
        Assert.Equal(2, list.Length)
        Assert.Equal({502, 9300}, {list(0).MessageID, list(1).KFZNr})
        Assert.Equal({"T-ST 9300", "Fahrer Aktiv"}, {list(1).Kennzeichen, list(1).PersonalName})
        ' Staff 9301 has no assignment and gets 503.
        Assert.Equal(503, New Staff.MasterData(Db()).CurrentAssignedVehicles(9301, User)(0).MessageID)
    End Sub
End Class
