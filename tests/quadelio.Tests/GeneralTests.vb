Imports System.IO
Imports System.Reflection
Imports Xunit
Imports quadelio

Public Class GeneralTests
    ''' <summary>
    ''' Non-public instance flags, so that reflection can reach the private methods ValidateLogin,
    ''' ListUserFields and UpdateUserFields.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Sub New()
        TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr=1",
            "INSERT INTO Parameter (ParameterNr, Aktiviert, Modul1, Modul2, Modul3) VALUES (1, 1, 'su-pw', 'sb-pw', 'mo-pw')")
    End Sub

    <Fact>
    Public Sub RoundTakesHalfAwayFromZero()
        ' Both cases sit on a midpoint. 12.5 becomes 13 and -1.25 becomes -1.3, so halves move
        ' away from zero. Rounding to even would give 12 and -1.2.
        Assert.Equal(13.0, General.Misc.Round(12.5, 0))
        Assert.Equal(-1.3, General.Misc.Round(-1.25, 1))
    End Sub

    <Fact>
    Public Sub ValidateLoginChecksFixedLoginsStaffPasswordsAndWindowsLogin()
        Dim store As String = Path.GetTempFileName()
        File.WriteAllText(store, "T5DOM\carl" & vbTab & "win-pw" & vbLf)
        Environment.SetEnvironmentVariable("SELLADOR_WINDOWS_LOGINS", store)
        ' Row 9100 may log in (Anmeldung=1) and has its own password. Row 9101 has a password but
        ' Anmeldung=0. Row 9102 uses Windows authentication with domain T5DOM and user carl, and
        ' has no password column.
        TestDatabase.Execute("DELETE FROM Personal WHERE ID BETWEEN 9100 AND 9199",
            "INSERT INTO Personal (ID, FahrerName, Anmeldung, Passwort) VALUES (9100, 'Anna', 1, 'anna-pw'), (9101, 'Bert', 0, 'bert-pw')",
            "INSERT INTO Personal (ID, FahrerName, Anmeldung, WindowsAuthentifizierung, Domäne, Benutzer) VALUES (9102, 'Carl', 1, 1, 'T5DOM', 'carl')")
        Using db As General.Database = TestDatabase.Open()
            Dim registration As New General.Registration(db)
            ' Staff are addressed as "ID - Name". The third argument, False, is passed unchanged
            ' to ValidateLogin on every call.
            Dim login = Function(user As String, password As String) CBool(GetType(General.Registration).GetMethod("ValidateLogin", Hidden).Invoke(registration, {user, password, False}))
            ' Each fixed login accepts only its own Modul password: Superuser is refused sb-pw,
            ' and Monteur is refused su-pw.
            Assert.Equal({True, False, True, True, False}, {login("Superuser", "su-pw"), login("Superuser", "sb-pw"), login("Sachbearbeiter", "sb-pw"), login("Monteur", "mo-pw"), login("Monteur", "su-pw")})
            ' A staff password opens only its own row. Superuser's password does not open row
            ' 9100, and row 9101 is refused even with its own password because Anmeldung is 0.
            Assert.Equal({True, False, False}, {login("9100 - Anna", "anna-pw"), login("9100 - Anna", "su-pw"), login("9101 - Bert", "bert-pw")})
            ' The Windows-authenticated row takes the password from the file, and an empty
            ' password is refused.
            Assert.Equal({True, False}, {login("9102 - Carl", "win-pw"), login("9102 - Carl", "")})
        End Using
        ' Cleared after the Using block so later tests do not see the temporary login file.
        Environment.SetEnvironmentVariable("SELLADOR_WINDOWS_LOGINS", Nothing)
        File.Delete(store)
    End Sub

    <Fact>
    Public Sub LicenceGateRefusesWithoutLicenceRow()
        Dim cs As String = TestDatabase.ConnectionString
        ' The static overload reports its inputs in order: empty user gives 101, empty password
        ' 102 and empty device 103. With all three filled in, the call still ends at 104.
        Assert.Equal({101, 102, 103, 104}, {General.Registration.ValidateLogin(cs, "", "x", "T5-1").MessageID, General.Registration.ValidateLogin(cs, "Superuser", "", "T5-1").MessageID,
                                            General.Registration.ValidateLogin(cs, "Superuser", "x", "").MessageID, General.Registration.ValidateLogin(cs, "Superuser", "x", "T5-1").MessageID})
        Using db As General.Database = TestDatabase.Open()
            Dim registration As New General.Registration(db)
            ' With no licence, the user limit refuses the driving-licence check form but lets the
            ' supplier form through.
            Assert.Equal({False, True}, {registration.ValidateUserLimit("03", "frmPersonalFührerscheinkontrolle"), registration.ValidateUserLimit("03", "frmLieferanten")})
            ' The device limit behaves the same way for the mobile-device licence check form.
            Assert.Equal({False, True}, {registration.ValidateDeviceLimit("03", "frmMobileGeräteFührerscheinkontrolle"), registration.ValidateDeviceLimit("03", "frmLieferanten")})
            ' The module check refuses both the driving-licence check form and the
            ' departure-control detail form, and passes the supplier form.
            Assert.Equal({False, False, True}, {registration.ValidateLicenseModule("03", "frmPersonalFührerscheinkontrolle"),
                                                registration.ValidateLicenseModule("03", "frmAbfahrtskontrolleDetail"), registration.ValidateLicenseModule("03", "frmLieferanten")})
        End Using
    End Sub

    <Fact>
    Public Sub ValidateRightRefusesListedFormsAndUnpermittedDevices()
        ' The row inserted without gesperrt makes frmLieferanten refused. The row with gesperrt=0
        ' does not refuse frmKunden. The device rows differ only in their Webservice flag.
        TestDatabase.Execute("DELETE FROM Berechtigungen WHERE Anmeldename LIKE '91__ - %'",
            "INSERT INTO Berechtigungen (Anmeldename, Formular) VALUES ('9100 - Anna', 'frmLieferanten')",
            "INSERT INTO Berechtigungen (Anmeldename, Formular, gesperrt) VALUES ('9100 - Anna', 'frmKunden', 0)",
            "DELETE FROM MobileGeräte WHERE GeräteID LIKE 'T5-%'",
            "INSERT INTO MobileGeräte (GeräteID, Webservice) VALUES ('T5-WEB', 1), ('T5-OFF', 0)")
        Using db As General.Database = TestDatabase.Open()
            Dim registration As New General.Registration(db)
            ' Another request's Registration, on its own Database that has ended since.
            Dim otherRequest As New General.Registration(TestDatabase.Ended())
            ' 106 marks the refused form. A form with no Berechtigungen row (frmFahrzeuge) and one
            ' with gesperrt=0 both give 100.
            Assert.Equal({106, 100, 100}, {registration.ValidateRight("9100 - Anna", "frmLieferanten").MessageID, registration.ValidateRight("9100 - Anna", "frmFahrzeuge").MessageID,
                                           registration.ValidateRight("9100 - Anna", "frmKunden").MessageID})
            ' A query that fails is no permit.
            Assert.False(otherRequest.ValidateRight("9100 - Anna", "frmFahrzeuge").IsSuccessful)
            Dim webservice As Boolean
            ' The device overload sets webservice by reference. AndAlso reads the flag only after
            ' the call has returned True.
            Assert.True(registration.ValidateRight("T5-WEB", webservice) AndAlso webservice)
            Assert.True(registration.ValidateRight("T5-OFF", webservice))
            Assert.False(webservice)
            ' An unknown device ID returns False.
            Assert.False(registration.ValidateRight("T5-NONE", webservice))
        End Using
    End Sub

    <Fact>
    Public Sub ActivateMobileDeviceActivatesOncePerCodeAndDevice()
        TestDatabase.Execute("DELETE FROM MobileGeräte WHERE GeräteID LIKE 'T5-%'",
            "INSERT INTO MobileGeräte (GeräteID, Aktivierungscode) VALUES ('T5-CODE1', 'T5-CODE1'), ('T5-CODE2', 'T5-CODE2')")
        Dim activate = Function(code As String, device As String, password As String) General.Registration.ActivateMobileDevice(TestDatabase.ConnectionString, code, device, "Phone", "Superuser", password).MessageID
        ' The order of calls matters. A wrong password gives 105. The first activation of T5-CODE1
        ' on T5-PHONE gives 116. Reusing that code for T5-PAD gives 114. A second code for the
        ' already activated T5-PHONE gives 115.
        Assert.Equal({105, 116, 114, 115}, {activate("T5-CODE1", "T5-PHONE", "wrong"), activate("T5-CODE1", "T5-PHONE", "su-pw"), activate("T5-CODE1", "T5-PAD", "su-pw"), activate("T5-CODE2", "T5-PHONE", "su-pw")})
        Using db As General.Database = TestDatabase.Open()
            Dim webservice As Boolean
            ' Activation leaves the phone known and with webservice set.
            Assert.True(New General.Registration(db).ValidateRight("T5-PHONE", webservice) AndAlso webservice)
        End Using
    End Sub

    <Fact>
    Public Sub GetParameterAndListUserFieldsReadActiveParameterRows()
        TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr BETWEEN 9100 AND 9199",
            "INSERT INTO Parameter (ParameterNr, Aktiviert, Text, Modul1, Modul6) VALUES (9100, 1, 'Texte', 'Feld A', NULL), (9101, 0, 'Aus', 'Feld B', NULL), (9102, 1, 'Mehr', 'Datum A', 'Ja A')")
        Using db As General.Database = TestDatabase.Open()
            Dim parameter As New General.Parameter(db)
            Dim otherRequest As New General.Parameter(TestDatabase.Ended())
            Dim active As General.Parameter.Parameter_Response = parameter.GetParameter(9100)
            ' An active row answers with MessageID 0 together with its Text and Modul1.
            Assert.Equal("0 Texte Feld A", active.MessageID & " " & active.Text & " " & active.Modul1)
            ' An inactive row and an absent row both give 112.
            Assert.Equal({112, 112}, {parameter.GetParameter(9101).MessageID, parameter.GetParameter(9199).MessageID})
            ' Parameter 1 holds the fixed logins' passwords.
            Dim passwords = parameter.GetParameter(1)
            ' Although row 1 is active, it comes back as 112 with an empty Modul1, so the fixed
            ' passwords are not handed out.
            Assert.Equal("112 ", passwords.MessageID & " " & passwords.Modul1)
            ' Arguments: the form, three parameter numbers and the user. The result is a head
            ' entry followed by 30 fields, with field n at index n+1.
            Dim fields = DirectCast(GetType(General.Parameter).GetMethod("ListUserFields", Hidden).Invoke(parameter, {"frmMAErfassen", 9100, 9101, 9102, "Superuser"}), General.Parameter.UserFields_Response())
            Assert.Equal(31, fields.Length)
            ' Index 1 (Freifeld0) takes the first parameter's Modul1. Index 2 gives 111, where
            ' that row's Modul2 is NULL. Index 11 (Freifeld10) gives 112 like the inactive 9101.
            ' Indexes 21 and 26 take 9102's Modul1 and Modul6.
            Assert.Equal({109, 109, 111, 112, 109, 109}, {fields(0).MessageID, fields(1).MessageID, fields(2).MessageID, fields(11).MessageID, fields(21).MessageID, fields(26).MessageID})
            ' Text becomes the heading and Modul1 the label. Freifeld0 is typed Text(50).
            Assert.Equal("Texte Feld A Freifeld0 Text(50)", String.Join(" ", fields(1).Überschrift, fields(1).Bezeichnung, fields(1).Feldname, fields(1).Datentyp))
            ' Freifeld20 is typed Datum and Freifeld25 Ja/Nein, both labelled from parameter 9102.
            Assert.Equal("Datum A Freifeld20 Datum|Ja A Freifeld25 Ja/Nein", String.Join(" ", fields(21).Bezeichnung, fields(21).Feldname, fields(21).Datentyp) & "|" & String.Join(" ", fields(26).Bezeichnung, fields(26).Feldname, fields(26).Datentyp))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateUserFieldsInsertsThenUpdatesTheRow()
        TestDatabase.Execute("DELETE FROM MangelFreifelder WHERE MAID BETWEEN 9100 AND 9199")
        Using db As General.Database = TestDatabase.Open()
            Dim update = Function(text0 As String, date20 As Date, yes25 As Boolean)
                             ' The argument order is form, table, key column, key, then 20 text
                             ' values (Freifeld0–19), 5 dates, 5 booleans and the user: 35 in all.
                             Dim values As New List(Of Object) From {"frmMAErfassen", "MangelFreifelder", "MAID", 9100, text0}
                             values.AddRange(Enumerable.Range(1, 19).Select(Function(i) CObj("v" & i)))
                             values.AddRange({CObj(date20), Nothing, Nothing, Nothing, Nothing, yes25, False, False, False, False, "Superuser"})
                             Return DirectCast(GetType(General.Parameter).GetMethod("UpdateUserFields", Hidden).Invoke(New General.Parameter(db), values.ToArray()), General.General_Response).MessageID
                         End Function
            ' Single fails if a second call inserted another row, which proves that the second
            ' call updated the row.
            Dim read = Function() db.FillDataTable("SELECT Freifeld0, Freifeld19, Freifeld20, Freifeld25 FROM MangelFreifelder WHERE MAID=9100").Rows.Cast(Of DataRow).Single().ItemArray
            Assert.Equal(0, update("alt", New Date(2024, 3, 1), True))
            Assert.Equal({"alt", "v19", CObj(New Date(2024, 3, 1)), True}, read())
            Assert.Equal(0, update("neu", Nothing, False))
            Assert.Equal({"neu", "v19", CObj(DBNull.Value), False}, read())
        End Using
    End Sub

    <Fact>
    Public Sub SupplierMasterDataReadsOneAndAll()
        TestDatabase.Execute("DELETE FROM Lieferanten WHERE LieferantenNr BETWEEN 9100 AND 9199",
            "INSERT INTO Lieferanten (LieferantenNr, KreditorNr, Lieferantenname, Ort, VSt) VALUES (9100, 'K9100', 'Teile GmbH', 'Bonn', '19')")
        Using db As General.Database = TestDatabase.Open()
            ' One instance for every call, beside another request's on a Database that has ended.
            Dim suppliers As New Supplier.MasterData(db)
            Dim otherRequest As New Supplier.MasterData(TestDatabase.Ended())
            Dim one As Supplier.MasterData.MasterData_Response = suppliers.GetMasterData(9100, "Superuser")
            ' 410 means found, followed by the row's columns in order.
            Assert.Equal("410 9100 K9100 Teile GmbH Bonn 19", String.Join(" ", one.MessageID, one.LieferantenNr, one.KreditorNr, one.Lieferantenname, one.Ort, one.VSt))
            ' An unknown number gives 411.
            Assert.Equal(411, suppliers.GetMasterData(9199, "Superuser").MessageID)
            Dim list As Supplier.MasterData.MasterData_Response() = suppliers.GetList("Superuser")
            ' Element 0 is a head entry with 412, and the suppliers follow it.
            Assert.Equal(412, list(0).MessageID)
            Assert.Contains(list, Function(s) s.LieferantenNr = 9100 AndAlso s.Lieferantenname = "Teile GmbH")
            ' A second call on the same instance returns as many entries as the first.
            Assert.Equal(list.Length, suppliers.GetList("Superuser").Length)
        End Using
    End Sub

    <Fact>
    Public Sub VehicleMasterDataReadsOneAndAll()
        TestDatabase.Execute("DELETE FROM Fahrzeuge WHERE KFZNr BETWEEN 9100 AND 9199",
            "INSERT INTO Fahrzeuge (KFZNr, Kennzeichen, Hersteller, Typ, Zulassung, Kostenträger, Kilometerstand, LauflEinheit, StandardAnhängerID) VALUES (9100, 'T5-KF 100', 'MAN', 'TGX', '2020-05-04', 'LKW', 123456, 2, 9101)")
        Using db As General.Database = TestDatabase.Open()
            Dim vehicles As New Vehicle.MasterData(db)
            Dim otherRequest As New Vehicle.MasterData(TestDatabase.Ended())
            Dim one As Vehicle.MasterData.MasterData_Response = vehicles.GetMasterData(9100, "Superuser")
            ' 400 means found. Zulassung is formatted only to compare the date part.
            Assert.Equal("400 9100 T5-KF 100 TGX LKW 123456 2 9101 2020-05-04", String.Join(" ", one.MessageID, one.KFZNr, one.Kennzeichen, one.Modell, one.Fahrzeugart, one.Kilometerstand, one.LauflEinheit, one.StandardAnhängerID, one.Zulassung.ToString("yyyy-MM-dd")))
            Assert.Equal(401, vehicles.GetMasterData(9199, "Superuser").MessageID)
            Dim list As Vehicle.MasterData.MasterData_Response() = vehicles.GetList("Superuser")
            ' As with suppliers, element 0 carries the list MessageID 402.
            Assert.Equal(402, list(0).MessageID)
            Assert.Contains(list, Function(v) v.KFZNr = 9100 AndAlso v.Kilometerstand = 123456)
        End Using
    End Sub

    <Fact>
    Public Sub FormatInvoiceNumberFollowsParameterFormatAndInvoiceYear()
        TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr IN (156, 1156, 2156)",
            "INSERT INTO Parameter (ParameterNr, Aktiviert, Text) VALUES (156, 1, '[RechnungsdatumYY]0000'), (1156, 1, '[RechnungsdatumYY]0000'), (2156, 1, '[RechnungsdatumYY]0000')",
            "DELETE FROM RechnungKopf WHERE RechnungsNr BETWEEN 9100 AND 9199", "INSERT INTO RechnungKopf VALUES (9101, '2021-06-15')",
            "DELETE FROM TankabrechnungKopf WHERE RechnungsNr BETWEEN 9100 AND 9199", "INSERT INTO TankabrechnungKopf VALUES (9102, '2022-06-15')",
            "DELETE FROM ManuelleRechnungKopf WHERE RechnungsNr BETWEEN 9100 AND 9199", "INSERT INTO ManuelleRechnungKopf VALUES (9103, '2023-06-15')")
        Using db As General.Database = TestDatabase.Open()
            Dim format = Function() {Sale.Invoicing.FormatInvoiceNumber(db, "WA", "9101"), Sale.Invoicing.FormatInvoiceNumber(db, "TA", "9102"), Sale.Invoicing.FormatInvoiceNumber(db, "MR", "9103")}
            ' For WA, the year 2021 gives "21", and "9101" already fills "0000", so the result is
            ' 219101.
            Assert.Equal({"219101", "229102", "239103"}, format())
            TestDatabase.Execute("UPDATE Parameter SET Text='000000' WHERE ParameterNr IN (156, 1156)", "UPDATE Parameter SET Aktiviert=0 WHERE ParameterNr=2156")
            ' The format "000000" pads to six digits (009101). The inactive parameter 2156 leaves
            ' 9103 unchanged.
            Assert.Equal({"009101", "009102", "9103"}, format())
            ' A number that is not purely digits is returned as given.
            Assert.Equal("R-9101", Sale.Invoicing.FormatInvoiceNumber(db, "WA", "R-9101"))
            ' Without a parameter row the number stays plain.
            TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr=156")
            Assert.Equal("9101", Sale.Invoicing.FormatInvoiceNumber(db, "WA", "9101"))
        End Using
    End Sub
End Class
