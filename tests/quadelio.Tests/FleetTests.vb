Imports System.IO
Imports Xunit
Imports quadelio

''' <summary>FleetERP.Accidents: vehicles, staff and customers 9200-9299, accident types "T6…", Parameter 8002.</summary>
Public Class FleetTests
    Inherits OneDatabasePerCall

    ''' <summary>
    ''' Tests FleetERP.Accidents on the shared test database. Each test instance first deletes all
    ''' rows in the 9200–9299 range, the T6 accident types and Parameter 8002, then seeds two
    ''' vehicles, two staff members, a customer and a licence. Accidents() builds a new
    ''' FleetERP.Accidents on Db() for every call. Results are checked by MessageID (700 create, 701
    ''' update, 702 delete, 703 listed, 704 none found, 705/706 details found or missing, 112
    ''' document folder unavailable) and by querying the tables directly.
    ''' </summary>
    Private Const User As String = "9202 - T6 Recorder"
    ''' <summary>
    ''' This subquery finds this test's accidents through their vehicles; the child-table deletes
    ''' depend on it.
    ''' </summary>
    Private Const Mine As String = "SELECT ID FROM UnfallKopf WHERE KFZNr BETWEEN 9200 AND 9299"
    ''' <summary>
    ''' UseFolder writes this folder into Parameter 8002, and the document tests check the files it
    ''' holds.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "sellador-fleet-docs")

    Public Sub New()
        ' Child rows are deleted before UnfallKopf because each child DELETE finds its rows
        ' through the Mine subquery, which finds nothing once UnfallKopf is emptied. Vehicle 9201
        ' gets customer 9201 and an insurance number; 9202 gets neither, and only staff member
        ' 9201 has a licence row.
        TestDatabase.Execute(
            "DELETE FROM UnfallDokumente WHERE UnfallID IN (" & Mine & ")",
            "DELETE FROM UnfallFreifelder WHERE UnfallID IN (" & Mine & ")",
            "DELETE FROM UnfallFremdrechnung WHERE UnfallID IN (" & Mine & ")",
            "DELETE FROM UnfallWerkstattauftrag WHERE UnfallID IN (" & Mine & ")",
            "DELETE FROM Fahrzeugkosten WHERE KFZNr BETWEEN 9200 AND 9299",
            "DELETE FROM UnfallKopf WHERE KFZNr BETWEEN 9200 AND 9299",
            "DELETE FROM Unfallart WHERE Unfallart LIKE 'T6%'",
            "DELETE FROM Fahrzeuge WHERE KFZNr BETWEEN 9200 AND 9299",
            "DELETE FROM Personal WHERE ID BETWEEN 9200 AND 9299",
            "DELETE FROM PersonalFührerschein WHERE PersonalNr BETWEEN 9200 AND 9299",
            "DELETE FROM Kunden WHERE KundenNr BETWEEN 9200 AND 9299",
            "DELETE FROM Parameter WHERE ParameterNr=8002",
            "INSERT INTO Unfallart (Unfallart, Bezeichnung) VALUES ('T6A', 'Sheet metal'), ('T6B', 'Glass')",
            "INSERT INTO Kunden (KundenNr, Firma, IBAN) VALUES (9201, 'T6 Rentals', 'DE00 9201')",
            "INSERT INTO Fahrzeuge (KFZNr, Kennzeichen, Hersteller, VersicherungsNr, KundenNr) VALUES (9201, 'ZZ-T6 1', 'MAN', 'V-9201', 9201), (9202, 'AA-T6 2', 'DAF', NULL, NULL)",
            "INSERT INTO Personal (ID, FahrerNr, FahrerName, Ort) VALUES (9201, 'D9201', 'T6 Driver', 'Kassel'), (9202, 'D9202', 'T6 Recorder', NULL)",
            "INSERT INTO PersonalFührerschein (PersonalNr, Führerscheinnummer, Ablaufdatum) VALUES (9201, 'FS-9201', '2030-01-31')")
    End Sub

    Private Function Accidents() As FleetERP.Accidents
        Return New FleetERP.Accidents(Db())
    End Function

    ''' <summary>
    ''' Inserts an accident with driver 9201 and recorder 9202, then returns the highest ID on that
    ''' vehicle, which is the row just inserted.
    ''' </summary>
    Private Function NewAccident(kfzNr As Integer, art As String, erledigt As Integer, datum As String) As Integer
        TestDatabase.Execute("INSERT INTO UnfallKopf (KFZNr, Unfallart, Bezeichnung, FahrerID, Unfalldatum, PersonalID, Erledigt) VALUES (" &
                             kfzNr & ", '" & art & "', 'T6 accident', 9201, '" & datum & "', 9202, " & erledigt & ")")
        Return CInt(Rows(Mine & " AND KFZNr=" & kfzNr & " ORDER BY ID DESC")(0)("ID"))
    End Function

    <Fact>
    Public Sub CreateUpdateDetailsAndDeleteAnAccident()
        Dim happened As New Date(2024, 3, 5, 14, 30, 0)
        ' Nothing is passed for the second date, and the next check expects it as Datum IS NULL,
        ' while Unfalldatum keeps its time of day.
        Dim created = Accidents().CreateAccident(9201, "T6A", "Parking damage", 9201, happened, Nothing, 9202, User)
        Assert.Equal(700, created.MessageID)
        Dim id As Integer = CInt(created.Identity)
        Assert.Equal(1, Rows("SELECT ID FROM UnfallKopf WHERE ID=" & id & " AND KFZNr=9201 AND Datum IS NULL AND Unfalldatum='2024-03-05 14:30:00'").Count)

        ' The values are chosen so they can be told apart when read back below: O'Brien contains a
        ' quote, the three Booleans come back as Erledigt, Polizeibericht and Stillstand, and 12.5
        ' and 1234.75 come back as the own and third-party damage sums.
        Dim updated = Accidents().UpdateAccident(id, 9201, "T6A", "Rear collision", 9201, "At a junction", happened, "Kassel", "DE", New Date(2024, 3, 6), 9202,
                                                       "Bumper", "O'Brien", "Street 1", "Town", "34117", "VW Golf", "KS-OB 1", "Allianz", "POL-7", "0561", "Door", "Note",
                                                       True, True, "Report 7", False, "", 12.5, 1234.75, User)
        Assert.Equal(701, updated.MessageID)
        ' One row goes into every child table of the accident so the delete below can be checked
        ' against all of them; Freifeld25 = 1 is read back as True.
        TestDatabase.Execute("INSERT INTO UnfallFreifelder (UnfallID, Freifeld0, Freifeld20, Freifeld25) VALUES (" & id & ", 'free', '2024-01-02', 1)",
                             "INSERT INTO UnfallFremdrechnung (UnfallID) VALUES (" & id & ")",
                             "INSERT INTO UnfallWerkstattauftrag (UnfallID, WAID) VALUES (" & id & ", 1)",
                             "INSERT INTO Fahrzeugkosten (KFZNr, UnfallID) VALUES (9201, " & id & ")",
                             "INSERT INTO UnfallDokumente (UnfallID, Pfad) VALUES (" & id & ", 'x')")

        Dim d = Accidents().GetDetails(id, User)
        Assert.Equal(705, d.MessageID)
        ' Kennzeichen, VersicherungsNr and Hersteller come from vehicle 9201, and the Unfallkopf
        ' pair comes from the values given to UpdateAccident.
        Assert.Equal({"ZZ-T6 1", "V-9201", "KS-OB 1", "POL-7", "MAN"}, {d.FahrzeugeKennzeichen, d.VersicherungsNr, d.UnfallkopfKennzeichen, d.UnfallkopfVersicherungsNr, d.Hersteller})
        ' The details bring in the accident type text, the driver with licence, the vehicle's
        ' customer, the recorder (PersonalID 9202) as Erfasser, and the free fields.
        Assert.Equal({"Sheet metal", "Rear collision", "T6 Driver", "Kassel", "FS-9201", "T6 Rentals", "DE00 9201", "T6 Recorder", "O'Brien", "Report 7", "free"},
                     {d.Unfallartbez, d.Bezeichnung, d.FahrerName, d.FahrerOrt, d.FahrerFührerscheinnummer, d.KundeFirma, d.KundeIBAN, d.Erfasser, d.Geschädigter, d.PolizeiberichtText, d.Freifeld0})
        Assert.Equal({happened, New Date(2024, 3, 6), New Date(2030, 1, 31), New Date(2024, 1, 2)}, {d.UnfallDatum, d.Datum, d.FahrerFührerscheinAblaufdatum, d.Freifeld20})
        Assert.True(d.Erledigt AndAlso d.Polizeibericht AndAlso d.Freifeld25 AndAlso Not d.Stillstand)
        Assert.Equal({12.5, 1234.75}, {d.SummeEigenschaden, d.SummeFremdschaden})
        Assert.Equal(9201, d.FahrerID)

        ' Deleting removes the accident with every child row, after which the details give 706
        ' instead of 705.
        Assert.Equal(702, Accidents().DeleteAccident(id, User).MessageID)
        Assert.Equal(0, Rows("SELECT UnfallID FROM UnfallFreifelder WHERE UnfallID=" & id & " UNION ALL SELECT UnfallID FROM UnfallFremdrechnung WHERE UnfallID=" & id &
                             " UNION ALL SELECT UnfallID FROM UnfallWerkstattauftrag WHERE UnfallID=" & id & " UNION ALL SELECT UnfallID FROM Fahrzeugkosten WHERE UnfallID=" & id &
                             " UNION ALL SELECT UnfallID FROM UnfallDokumente WHERE UnfallID=" & id & " UNION ALL SELECT ID FROM UnfallKopf WHERE ID=" & id).Count)
        Assert.Equal(706, Accidents().GetDetails(id, User).MessageID)
    End Sub

    <Fact>
    Public Sub GetListFiltersOpenClosedAndVehicleAndSorts()
        Dim open As Integer = NewAccident(9201, "T6A", 0, "2024-01-10")
        Dim closed As Integer = NewAccident(9202, "T6B", 1, "2024-02-10")
        ' Skips the first element, which holds the MessageID and count rather than an accident,
        ' and keeps only this test's two IDs in list order, so other accidents in the database
        ' don't matter.
        Dim ids = Function(list As FleetERP.Accidents.Accident_Response()) list.Skip(1).Select(Function(r) r.UnfallID).Where(Function(x) x = open OrElse x = closed).ToArray()

        ' An accident without a driver is listed too.
        TestDatabase.Execute("INSERT INTO UnfallKopf (KFZNr, Unfallart, Bezeichnung, FahrerID, Unfalldatum, PersonalID, Erledigt) VALUES (9201, 'T6B', 'No driver', 0, '2024-01-20', 9202, 0)")
        Dim mine = Accidents()
        Dim otherRequest As New FleetERP.Accidents(TestDatabase.Ended())
        Dim all = mine.GetList("ID", User)
        Assert.Equal(703, all(0).MessageID)
        ' FahrerID 0 has no Personal row, yet the accident is listed with FahrerID 0 and an empty
        ' FahrerName instead of being dropped.
        Assert.Equal({"No driver|0|"}, all.Where(Function(r) r.Bezeichnung = "No driver").Select(Function(r) r.Bezeichnung & "|" & r.FahrerID & "|" & r.FahrerName))
        ' The first element's message holds the accident count after a colon, for example a list
        ' of length 4 carries a count of 3.
        Assert.Equal(all.Length - 1, CInt(all(0).Message.Split(":"c)(1)))
        Assert.Equal({open, closed}, ids(all))
        Dim row = all.Single(Function(r) r.UnfallID = open)
        Assert.Equal({"ZZ-T6 1", "Sheet metal", "T6 Driver", "T6 Recorder"}, {row.Kennzeichen, row.Unfallartbez, row.FahrerName, row.PersonalName})
        Assert.Equal(New Date(2024, 1, 10), row.UnfallDatum)
        ' Index numbers the accident rows 1, 2, 3 and so on in the order returned.
        Assert.Equal(Enumerable.Range(1, all.Length - 1), all.Skip(1).Select(Function(r) r.Index))

        ' ListOpen keeps only unfinished accidents, ListClosed only finished ones, and KFZNr only
        ' that vehicle's.
        Dim openList = mine.GetList("ID", User, ListOpen:=True)
        Assert.Equal({open}, ids(openList))
        Assert.All(openList.Skip(1), Sub(r) Assert.False(r.Erledigt))
        Dim closedList = Accidents().GetList("ID", User, ListClosed:=True)
        Assert.Equal({closed}, ids(closedList))
        Assert.All(closedList.Skip(1), Sub(r) Assert.True(r.Erledigt))
        Dim vehicle = Accidents().GetList("ID", User, KFZNr:=9202)
        Assert.Equal({closed}, vehicle.Skip(1).Select(Function(r) r.UnfallID))

        ' Sorted by Kennzeichen, 'AA-T6 2' of vehicle 9202 comes before 'ZZ-T6 1' of 9201, so
        ' closed comes first, the reverse of ID order.
        Assert.Equal({closed, open}, ids(Accidents().GetList("Kennzeichen", User)))
        ' Every other sort field must still give a list with 703.
        For Each field In {"KFZNr", "Unfallart", "FahrerName", "PersonalName", "Unfalldatum", "Erledigt"}
            Assert.Equal(703, Accidents().GetList(field, User, KFZNr:=9201)(0).MessageID)
        Next
        ' Vehicle 9299 has no accidents, so the result is a single element carrying 704.
        Dim none = Accidents().GetList("ID", User, KFZNr:=9299)
        Assert.Equal({704}, none.Select(Function(r) r.MessageID))
    End Sub

    <Fact>
    Public Sub AccidentDocumentsAreWrittenListedUpdatedAndDeleted()
        Dim id As Integer = NewAccident(9201, "T6A", 0, "2024-01-10")
        ' An active Parameter 8002 pointing at a fresh folder has to exist before any document is
        ' written.
        UseFolder(True)
        Dim png As String
        ' A 4×2 PNG made in memory gives real image bytes for both the stored file and the
        ' thumbnail.
        Using bmp As New Drawing.Bitmap(4, 2), ms As New MemoryStream()
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            png = Convert.ToBase64String(ms.ToArray())
        End Using
        Dim noteData As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("T6 note"))

        Dim photo As General.Database.Insert_Response
        ' The stored Datum must read 7 March 2024, and the file must hold exactly the decoded
        ' bytes under the name given.
        InGerman(Sub() photo = Accidents().CreateAccidentDocument(id, "Photo", "photo.png", 9202, New Date(2024, 3, 7), png, User))
        Assert.Equal(700, photo.MessageID)
        Assert.Equal(New Date(2024, 3, 7), CDate(Value("SELECT Datum FROM UnfallDokumente WHERE ID=" & photo.Identity)))
        Assert.Equal(png, Convert.ToBase64String(File.ReadAllBytes(Path.Combine(folder, "photo.png"))))
        ' A document without a date whose data is plain text is accepted too.
        Dim note = Accidents().CreateAccidentDocument(id, "Note", "note.txt", 9202, Nothing, noteData, User)
        Assert.Equal(700, note.MessageID)

        InGerman(Sub() Assert.Equal(701, Accidents().UpdateAccidentDocument(CInt(photo.Identity), "Front photo", 9201, New Date(2024, 3, 8), User).MessageID))
        ' A document without a date keeps none.
        Assert.Equal(701, Accidents().UpdateAccidentDocument(CInt(note.Identity), "Note", 9202, Nothing, User).MessageID)
        Assert.Equal(1, Rows("SELECT ID FROM UnfallDokumente WHERE Datum IS NULL AND ID=" & note.Identity).Count)

        ' A document ID with accident ID 0 returns that one document with its data; PersonalName
        ' follows the 9201 given in the update.
        Dim one = Accidents().GetAccidentDocuments(CInt(photo.Identity), 0, False, User)
        Assert.Equal({703, 703}, one.Select(Function(r) r.MessageID))
        Assert.Equal({"Front photo", "T6 Driver", png}, {one(1).Bezeichnung, one(1).PersonalName, one(1).Base64Stream})
        Assert.Equal(New Date(2024, 3, 8), one(1).Datum)
        ' FF D8 opens every JPEG file, so the thumbnail is a JPEG although the source is a PNG.
        Assert.Equal({&HFF, &HD8}, Convert.FromBase64String(one(1).Thumbnail).Take(2).Select(Function(b) CInt(b)))

        Dim mine = Accidents()
        ' Accident ID with True lists all of the accident's documents without their data; the text
        ' note gets no thumbnail.
        Dim both = mine.GetAccidentDocuments(0, id, True, User)
        Assert.Equal({CInt(photo.Identity), CInt(note.Identity)}, both.Skip(1).Select(Function(r) r.Identity).OrderBy(Function(x) x))
        Assert.All(both.Skip(1), Sub(r) Assert.Equal("", r.Base64Stream))
        Assert.Equal("", both.Single(Function(r) r.Identity = note.Identity).Thumbnail)

        Assert.Equal(702, mine.DeleteAccidentDocument(CInt(note.Identity), User).MessageID)
        ' Once deleted, the document is no longer found and the call gives 704.
        Assert.Equal(704, Accidents().GetAccidentDocuments(CInt(note.Identity), 0, False, User)(0).MessageID)
    End Sub

    <Fact>
    Public Sub DocumentNeedsTheActiveFolderParameterAndStaysInIt()
        Dim id As Integer = NewAccident(9201, "T6A", 0, "2024-01-10")
        Dim data As String = Convert.ToBase64String({1, 2, 3})
        UseFolder(True)
        ' A name that climbs out of the folder with ..\ must fail and leave no file in the temp
        ' folder above it.
        Dim escape = Accidents().CreateAccidentDocument(id, "Escape", "..\t6-escape.bin", 9202, Nothing, data, User)
        Assert.False(escape.IsSuccessful)
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "t6-escape.bin")))

        UseFolder(False)
        ' An inactive Parameter 8002 and a missing one both give 112, and none of the three failed
        ' calls may leave a document row.
        Assert.Equal(112, Accidents().CreateAccidentDocument(id, "Off", "off.bin", 9202, Nothing, data, User).MessageID)
        TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr=8002")
        Assert.Equal(112, Accidents().CreateAccidentDocument(id, "None", "none.bin", 9202, Nothing, data, User).MessageID)
        Assert.Equal(0, Rows("SELECT ID FROM UnfallDokumente WHERE UnfallID=" & id).Count)
    End Sub

    ''' <summary>A fresh document folder, and Parameter 8002 pointing at it (active or not).</summary>
    Private Sub UseFolder(active As Boolean)
        ' Deleting the folder first removes files from earlier runs, so the file checks see only
        ' this test's output.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' Parameter 8002 keeps the folder in Text and whether documents may be written in
        ' Aktiviert.
        TestDatabase.Execute("DELETE FROM Parameter WHERE ParameterNr=8002",
                             "INSERT INTO Parameter (ParameterNr, Aktiviert, Text) VALUES (8002, " & If(active, 1, 0) & ", '" & folder & "')")
    End Sub
End Class
