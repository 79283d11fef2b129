' Reads and writes the staff-side records of the database: departure control templates,
' AbfahrtskontrolleKopf headers, AbfahrtskontrollePositionen rows and AbfahrtskontrolleDokumente
' files, RFID scans sent as a semicolon-separated string, and staff master data with current
' vehicle assignments. Nearly every operation comes as a pair. A Shared overload builds a Database
' from a connection string, checks ValidateWebservicePermission with password and device, and
' hands the call to an instance method on a new object sharing that Database, which it disposes in
' Finally. All instance methods except the two RFID ones check ValidateRight for a form name
' before running SQL through mydb. Results come back as structures carrying IsSuccessful, Message
' and MessageID; list results are arrays whose element 0 is a header, exceptions become MessageID
' -2 where SqlException is caught separately and -1 otherwise, and inserts read their new key back
' through @@IDENTITY.
Imports System.Data.OleDb
Imports Microsoft.Data.SqlClient
Imports quadelio.General

''' <summary>
''' Has no fields or methods of its own; it only groups the three nested classes, each of which
''' receives the Database it works on through its constructor.
''' </summary>
Public Class Staff

    ''' <summary>
    ''' Covers four groups of tables: task templates linked to vehicles, AbfahrtskontrolleKopf
    ''' headers, AbfahrtskontrollePositionen rows (one per task of a header), and
    ''' AbfahrtskontrolleDokumente entries whose files live in a folder named by a parameter.
    ''' Writers build SQL text directly, doubling single quotes in every string value and turning an
    ''' unset Date into NULL. Lists are read through a DataTable and single records through a
    ''' reader.
    ''' </summary>
    Public Class DepartureControl

        ''' <summary>
        ''' Each instance keeps the Database it was given.
        ''' </summary>
        Private mydb As Database

        ''' <summary>
        ''' Stores the Database as given, without opening or checking it. The Shared overloads
        ''' create one Database per call and dispose it in Finally, so an instance they build is
        ''' only usable while that call runs.
        ''' </summary>
        Public Sub New(ByVal db As Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        'ABFAHRTSKONTROLLEN------------------------------------------------------------

        Public Structure Pattern_Response
            ''' <summary>
            ''' Element 0 of an array from GetPatternList sets only IsSuccessful, Message, MessageID
            ''' and empty strings; the remaining fields are filled only in elements 1 and up, one
            ''' element per template task.
            ''' </summary>
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public VorlageID As Integer
            Public VorlageKurzbezeichnung As String
            Public AufgabeReihenfolge As Integer
            Public AufgabeID As Integer
            Public AufgabeKurzbezeichnung As String
            Public AufgabeBeschreibung As String
            Public AufgabePriorität As String
            Public AufgabePflicht As Boolean
            Public AufgabeIstMangel As Boolean
        End Structure

        ''' <summary>
        ''' Returns every task of every template linked to vehicle KFZNr, one array element per task
        ''' after a header element. The SQL is built first but runs only after ValidateRight grants
        ''' frmAbfahrtskontrolleVorlagen to User; a refusal returns the refusal's status, text and
        ''' ID in a one-element array.
        ''' </summary>
        Public Function GetPatternList(ByVal KFZNr As Integer, ByVal User As String) As Pattern_Response()
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""
                ' The inner joins lead from Fahrzeuge through AbfahrtskontrolleVorlagenZuordnung
                ' to AbfahrtskontrolleVorlagen, then through AbfahrtskontrolleVorlageAufgaben to
                ' AbfahrtskontrolleAufgaben, so a vehicle with no template, or a template with no
                ' tasks, adds no rows. Sorting by template ID and then Reihenfolge keeps the tasks
                ' of one template together and in sequence. The aliases VorlagenKurzbezeichnung
                ' and AufgabenKurzbezeichnung keep the two Kurzbezeichnung columns apart, since
                ' the row loop reads columns by name.
                mySQL = "SELECT Fahrzeuge.KFZNr, AbfahrtskontrolleVorlagenZuordnung.AbfahrtskontrolleVorlagenID, AbfahrtskontrolleVorlagen.Kurzbezeichnung AS VorlagenKurzbezeichnung, AbfahrtskontrolleVorlageAufgaben.Reihenfolge, AbfahrtskontrolleVorlageAufgaben.AbfahrtskontrolleAufgabeID, AbfahrtskontrolleAufgaben.Kurzbezeichnung AS AufgabenKurzbezeichnung, AbfahrtskontrolleAufgaben.Beschreibung, AbfahrtskontrolleAufgaben.Priorität, AbfahrtskontrolleAufgaben.Pflicht, AbfahrtskontrolleAufgaben.IstMangel FROM AbfahrtskontrolleAufgaben INNER JOIN ((Fahrzeuge INNER JOIN AbfahrtskontrolleVorlagenZuordnung ON Fahrzeuge.KFZNr = AbfahrtskontrolleVorlagenZuordnung.KFZNr) INNER JOIN (AbfahrtskontrolleVorlagen INNER JOIN AbfahrtskontrolleVorlageAufgaben ON AbfahrtskontrolleVorlagen.ID = AbfahrtskontrolleVorlageAufgaben.AbfahrtskontrolleVorlageID) ON AbfahrtskontrolleVorlagenZuordnung.AbfahrtskontrolleVorlagenID = AbfahrtskontrolleVorlagen.ID) ON AbfahrtskontrolleAufgaben.ID = AbfahrtskontrolleVorlageAufgaben.AbfahrtskontrolleAufgabeID WHERE Fahrzeuge.KFZNr=" & KFZNr & " ORDER BY AbfahrtskontrolleVorlagenZuordnung.AbfahrtskontrolleVorlagenID, AbfahrtskontrolleVorlageAufgaben.Reihenfolge"

                myResponse = Registration.ValidateRight(User, "frmAbfahrtskontrolleVorlagen")
                If myResponse.IsSuccessful Then

                    Dim myDT As System.Data.DataTable

                    myDT = mydb.FillDataTable(mySQL)

                    If myDT.Rows.Count > 0 Then
                        ' In VB, Dim a(n) declares indices 0 to n, so with 3 rows this array has 4
                        ' elements: element 0 is the header and elements 1 to 3 hold the rows.
                        Dim myReturn(myDT.Rows.Count) As Pattern_Response
                        myReturn(0).IsSuccessful = True
                        ' Str puts a leading space before a non-negative number, so 3 rows give
                        ' the text "List successful - Rows: 3" without an explicit separator.
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 303

                        ' String fields of a new structure start as Nothing; the header sets them
                        ' to empty strings so every element hands back strings instead of Nothing.
                        myReturn(0).VorlageKurzbezeichnung = ""
                        myReturn(0).AufgabeKurzbezeichnung = ""
                        myReturn(0).AufgabeBeschreibung = ""
                        myReturn(0).AufgabePriorität = ""

                        ' Array element i takes DataTable row i - 1, and Index stores i, so Index
                        ' always equals the element's position in the returned array.
                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 303
                            myReturn(i).Index = i
                            myReturn(i).VorlageID = myDT.Rows((i - 1)).Item("AbfahrtskontrolleVorlagenID")
                            myReturn(i).VorlageKurzbezeichnung = myDT.Rows((i - 1)).Item("VorlagenKurzbezeichnung").ToString
                            myReturn(i).AufgabeReihenfolge = myDT.Rows((i - 1)).Item("Reihenfolge")
                            myReturn(i).AufgabeID = myDT.Rows((i - 1)).Item("AbfahrtskontrolleAufgabeID")
                            myReturn(i).AufgabeKurzbezeichnung = myDT.Rows((i - 1)).Item("AufgabenKurzbezeichnung").ToString
                            myReturn(i).AufgabeBeschreibung = myDT.Rows((i - 1)).Item("Beschreibung").ToString
                            myReturn(i).AufgabePriorität = myDT.Rows((i - 1)).Item("Priorität").ToString
                            ' CBool converts the stored values to Boolean; a NULL in Pflicht or
                            ' IstMangel makes CBool throw, which lands in the general catch and
                            ' replaces the whole list with a single MessageID -1 element.
                            myReturn(i).AufgabePflicht = CBool(myDT.Rows((i - 1)).Item("Pflicht"))
                            myReturn(i).AufgabeIstMangel = CBool(myDT.Rows((i - 1)).Item("IstMangel"))
                        Next

                        GetPatternList = myReturn
                    Else
                        ' An empty result still reports IsSuccessful True; callers tell "no rows"
                        ' (304) from a populated list (303) by MessageID, not by IsSuccessful.
                        Dim myReturn(0) As Pattern_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 304
                        myReturn(0).VorlageKurzbezeichnung = ""
                        myReturn(0).AufgabeKurzbezeichnung = ""
                        myReturn(0).AufgabeBeschreibung = ""
                        myReturn(0).AufgabePriorität = ""

                        GetPatternList = myReturn
                    End If

                Else
                    ' Refusal by ValidateRight reuses the status, text and ID that Registration
                    ' produced, so callers see the rights message unchanged.
                    Dim myReturn(0) As Pattern_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).VorlageKurzbezeichnung = ""
                    myReturn(0).AufgabeKurzbezeichnung = ""
                    myReturn(0).AufgabeBeschreibung = ""
                    myReturn(0).AufgabePriorität = ""

                    GetPatternList = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                ' SqlException derives from Exception, so this catch must stay before the general
                ' one; placed after it, it would never run, and SQL failures would get -1 instead
                ' of -2.
                Dim myReturn(0) As Pattern_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2
                myReturn(0).VorlageKurzbezeichnung = ""
                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""

                GetPatternList = myReturn

            Catch ex As Exception
                ' Any other failure, including conversion errors while copying rows, discards
                ' partial results and returns one element with MessageID -1.
                Dim myReturn(0) As Pattern_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).VorlageKurzbezeichnung = ""
                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""

                GetPatternList = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point: checks User, Password and DeviceID against
        ''' frmAbfahrtskontrolleVorlagen, then runs the instance method on a DepartureControl
        ''' sharing a Database opened for this call only. User is checked twice, once here with
        ''' password and device and once more by ValidateRight inside the instance method.
        ''' </summary>
        Public Shared Function GetPatternList(ByVal ConnectionString As String, ByVal KFZNr As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Pattern_Response()
            ' This Database lives only for this call; the Finally below disposes it on every path,
            ' including the return of the instance method's result.
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmAbfahrtskontrolleVorlagen", DeviceID)
                If myResponse.IsSuccessful Then
                    ' The instance method's array passes through unchanged, header element
                    ' included.
                    GetPatternList = departureControl.GetPatternList(KFZNr, User)
                Else
                    Dim myReturn(0) As Pattern_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).VorlageKurzbezeichnung = ""
                    myReturn(0).AufgabeKurzbezeichnung = ""
                    myReturn(0).AufgabeBeschreibung = ""
                    myReturn(0).AufgabePriorität = ""

                    GetPatternList = myReturn
                End If
            Catch ex As Exception
                ' Only failures in construction-free steps reach here, because the instance method
                ' turns its own exceptions into result values.
                Dim myReturn(0) As Pattern_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).VorlageKurzbezeichnung = ""
                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""

                GetPatternList = myReturn
            Finally
                ' Disposal runs after the result has been assigned, so the returned structures no
                ' longer depend on the Database.
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Inserts one AbfahrtskontrolleKopf row after ValidateRight grants
        ''' frmAbfahrtskontrolleDetail, then returns its new ID in Identity. Integers, Booleans and
        ''' numbers are all written as quoted text, and the database converts them to the column
        ''' types.
        ''' </summary>
        Public Function CreateDepartureControl(ByVal PersonalNr As Integer, ByVal KFZNr As Integer, ByVal Kontrolldatum As Date, ByVal Kontrollort As String, ByVal Longitude As Double, ByVal Latitude As Double, ByVal Kurzbezeichnung As String, ByVal Kilometerstand As Double, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String, ByVal DeviceID As String) As Database.Insert_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmAbfahrtskontrolleDetail")
                If myResponse.IsSuccessful Then
                    Dim myErledigtDatum As String
                    ' CDate("00:00:00") equals the default Date value, midnight of day one of year
                    ' one, so an ErledigtDatum left unset becomes NULL. Both fragments end with ",
                    ' '", the separator plus the opening quote of the next value, PersonalID; with
                    ' PersonalID 5 the unset case yields "NULL, '5', " and the set case the quoted
                    ' date followed by ", '5', ".
                    If ErledigtDatum = CDate("00:00:00") Then
                        myErledigtDatum = "NULL, '"
                    Else
                        myErledigtDatum = "'" & ErledigtDatum.ToString("s") & "', '"
                    End If
                    Dim myDatum As String
                    ' Same sentinel test for Datum; here the fragment opens the quote of the value
                    ' that follows it, DeviceID.
                    If Datum = CDate("00:00:00") Then
                        myDatum = "NULL, '"
                    Else
                        myDatum = "'" & Datum.ToString("s") & "', '"
                    End If

                    ' Values are matched to columns by position, so the column list and the value
                    ' list must keep the same order and count. In this statement
                    ' LetzterZugriff_Benutzer receives DeviceID, while CreatePosition writes User
                    ' into the same column. A Double concatenated into a string takes the current
                    ' culture's decimal separator; the Replace turns a comma into a dot, e.g.
                    ' 8,6821 becomes 8.6821. Dates and Now() are written in the ISO 8601 form
                    ' ("s"), which the database reads the same under every language.
                    mySQL = "INSERT INTO AbfahrtskontrolleKopf (PersonalNr, KFZNr, Kontrolldatum, Kontrollort, Longitude, Latitude, Kurzbezeichnung, Kilometerstand, Erledigt, ErledigtDatum, PersonalID, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & PersonalNr & "', '" & KFZNr & "', '" & Kontrolldatum.ToString("s") & "', '" & Replace(Kontrollort, "'", "''") & "', '" & Replace(Longitude, ",", ".") & "', '" & Replace(Latitude, ",", ".") & "', '" & Replace(Kurzbezeichnung, "'", "''") & "', '" & Replace(Kilometerstand, ",", ".") & "', '" & Erledigt & "', " & myErledigtDatum & PersonalID & "', " & myDatum & Replace(DeviceID, "'", "''") & "', '" & Now().ToString("s") & "')"

                    ' ExecuteSQL reports failure as a General_Response rather than an exception,
                    ' so the status is checked below before reporting success.
                    myResponse = mydb.ExecuteSQL(mySQL)

                    ' @@IDENTITY returns the last identity value generated in the current session,
                    ' so this query has to follow the insert with no other insert in between. The
                    ' query runs even when the insert failed, but Identity is copied only on
                    ' success and otherwise stays 0.
                    Dim myReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    myReader.Read()
                    If myResponse.IsSuccessful Then CreateDepartureControl.Identity = myReader("ID")
                    ' The reader is closed before the result is built so it is not left open on
                    ' the shared Database.
                    myReader.Close()

                    ' Success reports MessageID 300; a failed insert passes ExecuteSQL's status
                    ' and text through instead.
                    If myResponse.IsSuccessful Then
                        CreateDepartureControl.IsSuccessful = True
                        CreateDepartureControl.Message = "Departure Control successfully created"
                        CreateDepartureControl.MessageID = 300
                    Else
                        CreateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                        CreateDepartureControl.Message = myResponse.Message
                        CreateDepartureControl.MessageID = myResponse.MessageID
                    End If
                Else
                    CreateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                    CreateDepartureControl.Message = myResponse.Message
                    CreateDepartureControl.MessageID = myResponse.MessageID
                End If
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                CreateDepartureControl.IsSuccessful = False
                CreateDepartureControl.Message = ex1.Message
                CreateDepartureControl.MessageID = -2
            Catch ex As Exception
                CreateDepartureControl.IsSuccessful = False
                CreateDepartureControl.Message = ex.Message
                CreateDepartureControl.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for creating a header: checks User, Password and DeviceID against
        ''' frmAbfahrtskontrolleDetail, then forwards every field, including DeviceID, to the
        ''' instance method, which writes DeviceID into the insert.
        ''' </summary>
        Public Shared Function CreateDepartureControl(ByVal ConnectionString As String, ByVal PersonalNr As Integer, ByVal KFZNr As Integer, ByVal Kontrolldatum As Date, ByVal Kontrollort As String, ByVal Longitude As Double, ByVal Latitude As Double, ByVal Kurzbezeichnung As String, ByVal Kilometerstand As Double, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Database.Insert_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response

                ' The form name matches the one the instance method checks with ValidateRight, so
                ' one right governs both steps.
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmAbfahrtskontrolleDetail", DeviceID)
                If myResponse.IsSuccessful Then
                    CreateDepartureControl = departureControl.CreateDepartureControl(PersonalNr, KFZNr, Kontrolldatum, Kontrollort, Longitude, Latitude, Kurzbezeichnung, Kilometerstand, Erledigt, ErledigtDatum, PersonalID, Datum, User, DeviceID)
                Else
                    CreateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                    CreateDepartureControl.Message = myResponse.Message
                    CreateDepartureControl.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                CreateDepartureControl.IsSuccessful = False
                CreateDepartureControl.Message = ex.Message
                CreateDepartureControl.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Inserts one AbfahrtskontrollePositionen row for task AbfahrtskontrolleAufgabeID under
        ''' header AbfahrtskontrolleID after ValidateRight grants frmAbfahrtskontrolleDetail, and
        ''' returns the new ID in Identity. Nothing here checks that the header or task exists; that
        ''' is left to the database.
        ''' </summary>
        Public Function CreatePosition(ByVal AbfahrtskontrolleID As Integer, ByVal AbfahrtskontrolleAufgabeID As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal Ergebnis As Boolean, ByVal Zusatzangabe As String, ByVal MangelID As Integer, ByVal Bemerkung As String, ByVal User As String) As Database.Insert_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmAbfahrtskontrolleDetail")
                If myResponse.IsSuccessful Then
                    Dim myErledigtDatum As String
                    ' Unset ErledigtDatum becomes NULL; the fragment carries the opening quote of
                    ' Ergebnis, so with Ergebnis True the text reads "NULL, 'True', ".
                    If ErledigtDatum = CDate("00:00:00") Then
                        myErledigtDatum = "NULL, '"
                    Else
                        myErledigtDatum = "'" & ErledigtDatum.ToString("s") & "', '"
                    End If

                    ' Values follow the column list by position; a Boolean concatenates as True or
                    ' False, the same text the Erledigt filters in GetList compare against.
                    mySQL = "INSERT INTO AbfahrtskontrollePositionen (AbfahrtskontrolleID, AbfahrtskontrolleAufgabeID, Erledigt, ErledigtDatum, Ergebnis, Zusatzangabe, MangelID, Bemerkung, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & AbfahrtskontrolleID & "', '" & AbfahrtskontrolleAufgabeID & "', '" & Erledigt & "', " & myErledigtDatum & Ergebnis & "', '" & Replace(Zusatzangabe, "'", "''") & "', '" & MangelID & "', '" & Replace(Bemerkung, "'", "''") & "', '" & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"

                    myResponse = mydb.ExecuteSQL(mySQL)

                    ' Same identity read as in CreateDepartureControl: it runs regardless of the
                    ' insert's outcome, and its value is kept only on success.
                    Dim myReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    myReader.Read()
                    If myResponse.IsSuccessful Then CreatePosition.Identity = myReader("ID")
                    myReader.Close()

                    ' Success reports MessageID 305.
                    If myResponse.IsSuccessful Then
                        CreatePosition.IsSuccessful = True
                        CreatePosition.Message = "Departure Control Position successfully created"
                        CreatePosition.MessageID = 305
                    Else
                        CreatePosition.IsSuccessful = myResponse.IsSuccessful
                        CreatePosition.Message = myResponse.Message
                        CreatePosition.MessageID = myResponse.MessageID
                    End If
                Else
                    CreatePosition.IsSuccessful = myResponse.IsSuccessful
                    CreatePosition.Message = myResponse.Message
                    CreatePosition.MessageID = myResponse.MessageID
                End If
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                CreatePosition.IsSuccessful = False
                CreatePosition.Message = ex1.Message
                CreatePosition.MessageID = -2
            Catch ex As Exception
                CreatePosition.IsSuccessful = False
                CreatePosition.Message = ex.Message
                CreatePosition.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for creating a position; DeviceID is used only for the permission check
        ''' and is not passed on, while User goes to the instance method and ends up in
        ''' LetzterZugriff_Benutzer.
        ''' </summary>
        Public Shared Function CreatePosition(ByVal ConnectionString As String, ByVal AbfahrtskontrolleID As Integer, ByVal AbfahrtskontrolleAufgabeID As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal Ergebnis As Boolean, ByVal Zusatzangabe As String, ByVal MangelID As Integer, ByVal Bemerkung As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Database.Insert_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response

                myResponse = registration.ValidateWebservicePermission(User, Password, "frmAbfahrtskontrolleDetail", DeviceID)
                If myResponse.IsSuccessful Then
                    CreatePosition = departureControl.CreatePosition(AbfahrtskontrolleID, AbfahrtskontrolleAufgabeID, Erledigt, ErledigtDatum, Ergebnis, Zusatzangabe, MangelID, Bemerkung, User)
                Else
                    CreatePosition.IsSuccessful = myResponse.IsSuccessful
                    CreatePosition.Message = myResponse.Message
                    CreatePosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                CreatePosition.IsSuccessful = False
                CreatePosition.Message = ex.Message
                CreatePosition.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Overwrites every editable column of AbfahrtskontrolleKopf row ID after ValidateRight
        ''' grants frmAbfahrtskontrolleDetail. No row count is examined, so an ID that matches no
        ''' row still yields the success message when ExecuteSQL reports success.
        ''' </summary>
        Public Function UpdateDepartureControl(ByVal ID As Integer, ByVal PersonalNr As Integer, ByVal KFZNr As Integer, ByVal Kontrolldatum As Date, ByVal Kontrollort As String, ByVal Longitude As Double, ByVal Latitude As Double, ByVal Kurzbezeichnung As String, ByVal Kilometerstand As Double, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String) As General_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmAbfahrtskontrolleDetail")
                If myResponse.IsSuccessful Then
                    Dim myErledigtDatum As String
                    ' In the SET form each assignment carries its own quotes, so these fragments
                    ' have no trailing separator: unset gives "ErledigtDatum=NULL, " and a set
                    ' date gives the quoted value.
                    If ErledigtDatum = CDate("00:00:00") Then
                        myErledigtDatum = "NULL"
                    Else
                        myErledigtDatum = "'" & ErledigtDatum.ToString("s") & "'"
                    End If
                    Dim myDatum As String
                    If Datum = CDate("00:00:00") Then
                        myDatum = "NULL"
                    Else
                        myDatum = "'" & Datum.ToString("s") & "'"
                    End If

                    ' The decimal and quote handling matches the insert; unlike
                    ' CreateDepartureControl, this statement writes User into
                    ' LetzterZugriff_Benutzer.
                    mySQL = "UPDATE AbfahrtskontrolleKopf SET PersonalNr='" & PersonalNr & "', KFZNr='" & KFZNr & "', Kontrolldatum='" & Kontrolldatum.ToString("s") & "', Kontrollort='" & Replace(Kontrollort, "'", "''") & "', Longitude='" & Replace(Longitude, ",", ".") & "', Latitude='" & Replace(Latitude, ",", ".") & "', Kurzbezeichnung='" & Replace(Kurzbezeichnung, "'", "''") & "', Kilometerstand='" & Replace(Kilometerstand, ",", ".") & "', Erledigt='" & Erledigt & "', ErledigtDatum=" & myErledigtDatum & ", PersonalID='" & PersonalID & "', Datum=" & myDatum & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ID=" & ID

                    myResponse = mydb.ExecuteSQL(mySQL)

                    If myResponse.IsSuccessful Then
                        UpdateDepartureControl.IsSuccessful = True
                        UpdateDepartureControl.Message = "Departure Control successfully updated"
                        ' Success reports MessageID 301.
                        UpdateDepartureControl.MessageID = 301
                    Else
                        UpdateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                        UpdateDepartureControl.Message = myResponse.Message
                        UpdateDepartureControl.MessageID = myResponse.MessageID
                    End If
                Else
                    UpdateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                    UpdateDepartureControl.Message = myResponse.Message
                    UpdateDepartureControl.MessageID = myResponse.MessageID
                End If
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                UpdateDepartureControl.IsSuccessful = False
                UpdateDepartureControl.Message = ex1.Message
                UpdateDepartureControl.MessageID = -2
            Catch ex As Exception
                UpdateDepartureControl.IsSuccessful = False
                UpdateDepartureControl.Message = ex.Message
                UpdateDepartureControl.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for updating a header; DeviceID serves only the permission check, and
        ''' User is forwarded for ValidateRight and the audit column.
        ''' </summary>
        Public Shared Function UpdateDepartureControl(ByVal ConnectionString As String, ByVal ID As Integer, ByVal PersonalNr As Integer, ByVal KFZNr As Integer, ByVal Kontrolldatum As Date, ByVal Kontrollort As String, ByVal Longitude As Double, ByVal Latitude As Double, ByVal Kurzbezeichnung As String, ByVal Kilometerstand As Double, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response

                myResponse = registration.ValidateWebservicePermission(User, Password, "frmAbfahrtskontrolleDetail", DeviceID)
                If myResponse.IsSuccessful Then
                    UpdateDepartureControl = departureControl.UpdateDepartureControl(ID, PersonalNr, KFZNr, Kontrolldatum, Kontrollort, Longitude, Latitude, Kurzbezeichnung, Kilometerstand, Erledigt, ErledigtDatum, PersonalID, Datum, User)
                Else
                    UpdateDepartureControl.IsSuccessful = myResponse.IsSuccessful
                    UpdateDepartureControl.Message = myResponse.Message
                    UpdateDepartureControl.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                UpdateDepartureControl.IsSuccessful = False
                UpdateDepartureControl.Message = ex.Message
                UpdateDepartureControl.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Updates the status fields of AbfahrtskontrollePositionen row ID after ValidateRight
        ''' grants frmAbfahrtskontrolleDetail.
        ''' </summary>
        Public Function UpdatePosition(ByVal ID As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal Ergebnis As Boolean, ByVal Zusatzangabe As String, ByVal MangelID As Integer, ByVal Bemerkung As String, ByVal User As String) As General_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmAbfahrtskontrolleDetail")
                If myResponse.IsSuccessful Then
                    Dim myErledigtDatum As String
                    If ErledigtDatum = CDate("00:00:00") Then
                        myErledigtDatum = "NULL"
                    Else
                        myErledigtDatum = "'" & ErledigtDatum.ToString("s") & "'"
                    End If

                    ' AbfahrtskontrolleID and AbfahrtskontrolleAufgabeID are not in the SET list,
                    ' so an update cannot move a position to another header or task.
                    mySQL = "UPDATE AbfahrtskontrollePositionen SET Erledigt='" & Erledigt & "', ErledigtDatum=" & myErledigtDatum & ", Ergebnis='" & Ergebnis & "', Zusatzangabe='" & Replace(Zusatzangabe, "'", "''") & "', MangelID='" & MangelID & "', Bemerkung='" & Replace(Bemerkung, "'", "''") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ID=" & ID

                    myResponse = mydb.ExecuteSQL(mySQL)

                    ' Success reports MessageID 306; as with the header update, the number of
                    ' changed rows is not checked.
                    If myResponse.IsSuccessful Then
                        UpdatePosition.IsSuccessful = True
                        UpdatePosition.Message = "Departure Control Position successfully updated"
                        UpdatePosition.MessageID = 306
                    Else
                        UpdatePosition.IsSuccessful = myResponse.IsSuccessful
                        UpdatePosition.Message = myResponse.Message
                        UpdatePosition.MessageID = myResponse.MessageID
                    End If
                Else
                    UpdatePosition.IsSuccessful = myResponse.IsSuccessful
                    UpdatePosition.Message = myResponse.Message
                    UpdatePosition.MessageID = myResponse.MessageID
                End If
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                UpdatePosition.IsSuccessful = False
                UpdatePosition.Message = ex1.Message
                UpdatePosition.MessageID = -2
            Catch ex As Exception
                UpdatePosition.IsSuccessful = False
                UpdatePosition.Message = ex.Message
                UpdatePosition.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for updating a position; it forwards User and uses DeviceID only for the
        ''' permission check.
        ''' </summary>
        Public Shared Function UpdatePosition(ByVal ConnectionString As String, ByVal ID As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal Ergebnis As Boolean, ByVal Zusatzangabe As String, ByVal MangelID As Integer, ByVal Bemerkung As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response

                myResponse = registration.ValidateWebservicePermission(User, Password, "frmAbfahrtskontrolleDetail", DeviceID)
                If myResponse.IsSuccessful Then
                    UpdatePosition = departureControl.UpdatePosition(ID, Erledigt, ErledigtDatum, Ergebnis, Zusatzangabe, MangelID, Bemerkung, User)
                Else
                    UpdatePosition.IsSuccessful = myResponse.IsSuccessful
                    UpdatePosition.Message = myResponse.Message
                    UpdatePosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                UpdatePosition.IsSuccessful = False
                UpdatePosition.Message = ex.Message
                UpdatePosition.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Header element and row elements share this structure; rows carry data read from
        ''' abfr_pabfahrtskontrollen, where AbfahrtskontrolleID comes from its ID column and
        ''' PersonalID from its PersonalNr column.
        ''' </summary>
        Public Structure DepartureControl_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public AbfahrtskontrolleID As Integer
            Public PersonalID As Integer
            Public FahrerNr As String
            Public FahrerName As String
            Public KFZNr As Integer
            Public Kennzeichen As String
            Public Kilometerstand As Integer
            Public LauflEinheit As Integer
            Public Fahrleistung As Integer
            Public LauflFormat As String
            Public Kontrolldatum As Date
            Public Kontrollort As String
            Public Longitude As Double
            Public Latitude As Double
            Public Kurzbezeichnung As String
            Public Erledigt As Boolean
            Public ErledigtDatum As Date
        End Structure

        ''' <summary>
        ''' Lists rows of abfr_pabfahrtskontrollen with at most one filter and one sort order, after
        ''' ValidateRight grants frmPersonalAbfahrtskontrollen.
        ''' </summary>
        Public Function GetList(ByVal SortByField As String, ByVal User As String, Optional ByVal ListOpen As Boolean = False, Optional ByVal ListClosed As Boolean = False, Optional ByVal KFZNr As Integer = 0, Optional ByVal PersonalID As Integer = 0, Optional ByVal ID As Integer = 0) As DepartureControl_Response()
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                ' The WHERE clause is built before the rights check, but the SQL runs only after
                ' it succeeds.
                mySQL = "SELECT * FROM abfr_pabfahrtskontrollen"
                ' Only the first true condition in this chain adds a filter, in the order
                ' ListClosed, ListOpen, KFZNr, PersonalID, ID. For example, ListOpen True with
                ' KFZNr 7 lists every row with Erledigt='False', of any vehicle. The ID filter
                ' uses >=, so ID 100 returns rows 100 and above, not just one.
                If ListClosed Then
                    '-------------------- Filtern: nur erledigt -----------------------------------------------------------
                    mySQL = mySQL & " WHERE Erledigt='True'"
                ElseIf ListOpen Then
                    '-------------------- Filtern: nur nicht erledigt -----------------------------------------------------
                    mySQL = mySQL & " WHERE Erledigt='False'"
                ElseIf KFZNr <> 0 Then
                    '------------------- Filtern: Fahrzeug -----------------------------------------------------------------
                    mySQL = mySQL & " WHERE KFZNr=" & KFZNr
                ElseIf PersonalID <> 0 Then
                    '------------------- Filtern: Personal -----------------------------------------------------------------
                    mySQL = mySQL & " WHERE PersonalNr=" & PersonalID
                ElseIf ID <> 0 Then
                    '------------------- Filtern: ID -----------------------------------------------------------------------
                    mySQL = mySQL & " WHERE ID>=" & ID
                End If

                ' frmPersonalAbfahrtskontrollen also governs GetDetails, GetPositions and the
                ' document methods, so granting it opens all of them.
                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    '-------------------- Sortierung des Recordsets ------------------------------------------------------
                    Select Case SortByField
                        ' Only these fixed ORDER BY texts reach the SQL; SortByField itself is
                        ' never concatenated, and any unknown value falls back to PersonalNr then
                        ' Kontrolldatum. Most cases add Kontrolldatum or ID as a second key so
                        ' that ties keep a fixed order.
                        Case "PersonalID"
                            mySQL = mySQL & " ORDER BY PersonalNr, Kontrolldatum"
                        Case "FahrerNr"
                            mySQL = mySQL & " ORDER BY FahrerNr, Kontrolldatum"
                        Case "FahrerName"
                            mySQL = mySQL & " ORDER BY FahrerName, Kontrolldatum"
                        Case "KFZNr"
                            mySQL = mySQL & " ORDER BY KFZNr, Kontrolldatum"
                        Case "AbfahrtskontrolleID"
                            ' ID alone suffices here because it identifies one row.
                            mySQL = mySQL & " ORDER BY ID"
                        Case "Kontrolldatum"
                            mySQL = mySQL & " ORDER BY Kontrolldatum, ID"
                        Case "Kurzbezeichnung"
                            mySQL = mySQL & " ORDER BY Kurzbezeichnung, Kontrolldatum"
                        Case "ErledigtDatum"
                            mySQL = mySQL & " ORDER BY ErledigtDatum, Kontrolldatum"
                        Case "Erledigt"
                            mySQL = mySQL & " ORDER BY Erledigt, Kontrolldatum"
                        Case Else
                            mySQL = mySQL & " ORDER BY PersonalNr, Kontrolldatum"
                    End Select
                    '-------------------- Datenzugriff -------------------------------------------------------------------
                    Dim myDT As System.Data.DataTable
                    myDT = mydb.FillDataTable(mySQL)

                    If myDT.Rows.Count > 0 Then
                        Dim myReturn(myDT.Rows.Count) As DepartureControl_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 303

                        myReturn(0).FahrerNr = ""
                        myReturn(0).FahrerName = ""
                        myReturn(0).Kennzeichen = ""
                        myReturn(0).LauflFormat = ""
                        myReturn(0).Kontrollort = ""
                        myReturn(0).Kurzbezeichnung = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 303
                            myReturn(i).Index = i
                            myReturn(i).AbfahrtskontrolleID = myDT.Rows((i - 1)).Item("ID")
                            myReturn(i).PersonalID = myDT.Rows((i - 1)).Item("PersonalNr")
                            ' A NULL FahrerNr becomes an empty string; the other string columns
                            ' get the same result from ToString, which turns DBNull into an empty
                            ' string.
                            If Not myDT.Rows((i - 1)).Item("FahrerNr") Is System.DBNull.Value Then
                                myReturn(i).FahrerNr = myDT.Rows((i - 1)).Item("FahrerNr").ToString
                            Else
                                myReturn(i).FahrerNr = ""
                            End If
                            myReturn(i).FahrerName = myDT.Rows((i - 1)).Item("FahrerName").ToString
                            myReturn(i).KFZNr = myDT.Rows((i - 1)).Item("KFZNr")
                            myReturn(i).Kennzeichen = myDT.Rows((i - 1)).Item("Kennzeichen").ToString
                            myReturn(i).Kilometerstand = myDT.Rows((i - 1)).Item("Kilometerstand")
                            myReturn(i).LauflEinheit = myDT.Rows((i - 1)).Item("LauflEinheit")
                            myReturn(i).Fahrleistung = myDT.Rows((i - 1)).Item("Fahrleistung")
                            myReturn(i).LauflFormat = myDT.Rows((i - 1)).Item("LauflFormat").ToString
                            myReturn(i).Kontrolldatum = myDT.Rows((i - 1)).Item("Kontrolldatum")
                            myReturn(i).Kontrollort = myDT.Rows((i - 1)).Item("Kontrollort").ToString
                            myReturn(i).Longitude = myDT.Rows((i - 1)).Item("Longitude")
                            myReturn(i).Latitude = myDT.Rows((i - 1)).Item("Latitude")
                            myReturn(i).Kurzbezeichnung = myDT.Rows((i - 1)).Item("Kurzbezeichnung").ToString
                            myReturn(i).Erledigt = myDT.Rows((i - 1)).Item("Erledigt")
                            ' A NULL ErledigtDatum leaves the field at the default Date, the same
                            ' value the write methods treat as "unset" and store as NULL.
                            If Not myDT.Rows((i - 1)).Item("ErledigtDatum") Is System.DBNull.Value Then
                                myReturn(i).ErledigtDatum = myDT.Rows((i - 1)).Item("ErledigtDatum")
                            End If

                        Next

                        ' On success the array holds Count + 1 elements, header first.
                        GetList = myReturn
                    Else
                        ' No matching rows is still a success, with MessageID 304 and a single
                        ' header element.
                        Dim myReturn(0) As DepartureControl_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 304

                        myReturn(0).FahrerNr = ""
                        myReturn(0).FahrerName = ""
                        myReturn(0).Kennzeichen = ""
                        myReturn(0).LauflFormat = ""
                        myReturn(0).Kontrollort = ""
                        myReturn(0).Kurzbezeichnung = ""

                        GetList = myReturn
                    End If
                Else
                    Dim myReturn(0) As DepartureControl_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).FahrerNr = ""
                    myReturn(0).FahrerName = ""
                    myReturn(0).Kennzeichen = ""
                    myReturn(0).LauflFormat = ""
                    myReturn(0).Kontrollort = ""
                    myReturn(0).Kurzbezeichnung = ""

                    GetList = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As DepartureControl_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2

                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).Kennzeichen = ""
                myReturn(0).LauflFormat = ""
                myReturn(0).Kontrollort = ""
                myReturn(0).Kurzbezeichnung = ""

                GetList = myReturn

            Catch ex As Exception
                Dim myReturn(0) As DepartureControl_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).Kennzeichen = ""
                myReturn(0).LauflFormat = ""
                myReturn(0).Kontrollort = ""
                myReturn(0).Kurzbezeichnung = ""

                GetList = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for GetList; the optional filters are forwarded in the same order, and
        ''' the same first-match precedence applies.
        ''' </summary>
        Public Shared Function GetList(ByVal ConnectionString As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String, Optional ByVal ListOpen As Boolean = False, Optional ByVal ListClosed As Boolean = False, Optional ByVal KFZNr As Integer = 0, Optional ByVal PersonalID As Integer = 0, Optional ByVal ID As Integer = 0) As DepartureControl_Response()
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    GetList = departureControl.GetList(SortByField, User, ListOpen, ListClosed, KFZNr, PersonalID, ID)
                Else
                    Dim myReturn(0) As DepartureControl_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).FahrerNr = ""
                    myReturn(0).FahrerName = ""
                    myReturn(0).Kennzeichen = ""
                    myReturn(0).LauflFormat = ""
                    myReturn(0).Kontrollort = ""
                    myReturn(0).Kurzbezeichnung = ""

                    GetList = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As DepartureControl_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).Kennzeichen = ""
                myReturn(0).LauflFormat = ""
                myReturn(0).Kontrollort = ""
                myReturn(0).Kurzbezeichnung = ""

                GetList = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads one row of abfr_pabfahrtskontrollen by ID into a single structure, not an array,
        ''' after ValidateRight grants frmPersonalAbfahrtskontrollen.
        ''' </summary>
        Public Function GetDetails(ByVal ID As Integer, ByVal User As String) As DepartureControl_Response
            Dim Registration As New Registration(mydb)
            ' Declared outside the Try so both catch blocks can fill and return the same
            ' structure.
            Dim myReturn As DepartureControl_Response
            Try
                Dim myResponse As General_Response

                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    Dim myResults As OleDbDataReader
                    ' Str(ID) adds a leading space, so ID 12 gives "WHERE ID= 12", which the SQL
                    ' parser accepts.
                    myResults = mydb.FillSqlDataReader("SELECT * FROM abfr_pabfahrtskontrollen WHERE ID=" & Str(ID))

                    ' Only the first row is read; if the view returned several rows for one ID,
                    ' the rest would be ignored.
                    If myResults.HasRows Then
                        myResults.Read()
                        myReturn.IsSuccessful = True
                        ' The message depends on Str's leading space as a separator: ID 12 gives
                        ' "Data set found for departure control 12", MessageID 307.
                        myReturn.Message = "Data set found for departure control" & Str(ID)
                        myReturn.MessageID = 307
                        myReturn.AbfahrtskontrolleID = myResults("ID")
                        myReturn.PersonalID = myResults("PersonalNr")
                        If Not myResults("FahrerNr") Is System.DBNull.Value Then
                            myReturn.FahrerNr = myResults("FahrerNr").ToString
                        Else
                            myReturn.FahrerNr = ""
                        End If
                        myReturn.FahrerName = myResults("FahrerName").ToString
                        myReturn.KFZNr = myResults("KFZNr")
                        myReturn.Kennzeichen = myResults("Kennzeichen").ToString
                        myReturn.Kilometerstand = myResults("Kilometerstand")
                        myReturn.LauflEinheit = myResults("LauflEinheit")
                        myReturn.Fahrleistung = myResults("Fahrleistung")
                        myReturn.LauflFormat = myResults("LauflFormat").ToString
                        myReturn.Kontrolldatum = myResults("Kontrolldatum")
                        myReturn.Kontrollort = myResults("Kontrollort").ToString
                        myReturn.Longitude = myResults("Longitude")
                        myReturn.Latitude = myResults("Latitude")
                        myReturn.Kurzbezeichnung = myResults("Kurzbezeichnung").ToString
                        myReturn.Erledigt = myResults("Erledigt")
                        If Not myResults("ErledigtDatum") Is System.DBNull.Value Then
                            myReturn.ErledigtDatum = myResults("ErledigtDatum")
                        End If

                    Else
                        ' Unlike the list methods, a missing record is reported as IsSuccessful
                        ' False with MessageID 308.
                        myReturn.IsSuccessful = False
                        myReturn.Message = "No data set found for departure control" & Str(ID)
                        myReturn.MessageID = 308

                        myReturn.FahrerNr = ""
                        myReturn.FahrerName = ""
                        myReturn.Kennzeichen = ""
                        myReturn.LauflFormat = ""
                        myReturn.Kontrollort = ""
                        myReturn.Kurzbezeichnung = ""
                    End If
                Else
                    myReturn.IsSuccessful = myResponse.IsSuccessful
                    myReturn.Message = myResponse.Message
                    myReturn.MessageID = myResponse.MessageID

                    myReturn.FahrerNr = ""
                    myReturn.FahrerName = ""
                    myReturn.Kennzeichen = ""
                    myReturn.LauflFormat = ""
                    myReturn.Kontrollort = ""
                    myReturn.Kurzbezeichnung = ""
                End If

                ' All non-exception paths return through this one assignment.
                GetDetails = myReturn
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                myReturn.IsSuccessful = False
                myReturn.Message = ex1.Message
                myReturn.MessageID = -2

                myReturn.FahrerNr = ""
                myReturn.FahrerName = ""
                myReturn.Kennzeichen = ""
                myReturn.LauflFormat = ""
                myReturn.Kontrollort = ""
                myReturn.Kurzbezeichnung = ""

                GetDetails = myReturn

            Catch ex As Exception
                myReturn.IsSuccessful = False
                myReturn.Message = ex.Message
                myReturn.MessageID = -1

                myReturn.FahrerNr = ""
                myReturn.FahrerName = ""
                myReturn.Kennzeichen = ""
                myReturn.LauflFormat = ""
                myReturn.Kontrollort = ""
                myReturn.Kurzbezeichnung = ""

                GetDetails = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for GetDetails; the refusal and error results fill the empty strings
        ''' directly on the function's own return value or a new structure.
        ''' </summary>
        Public Shared Function GetDetails(ByVal ConnectionString As String, ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As DepartureControl_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)

                If myResponse.IsSuccessful Then
                    ' The instance method repeats the rights check with ValidateRight before
                    ' reading.
                    GetDetails = departureControl.GetDetails(ID, User)
                Else
                    GetDetails.IsSuccessful = myResponse.IsSuccessful
                    GetDetails.Message = myResponse.Message
                    GetDetails.MessageID = myResponse.MessageID
                    GetDetails.FahrerNr = ""
                    GetDetails.FahrerName = ""
                    GetDetails.Kennzeichen = ""
                    GetDetails.LauflFormat = ""
                    GetDetails.Kontrollort = ""
                    GetDetails.Kurzbezeichnung = ""
                End If
            Catch ex As Exception
                ' A new structure is built here so a partially filled result cannot leak into the
                ' error response.
                Dim myReturn As DepartureControl_Response
                myReturn.IsSuccessful = False
                myReturn.Message = ex.Message
                myReturn.MessageID = -1
                myReturn.Kennzeichen = ""
                myReturn.FahrerNr = ""
                myReturn.FahrerName = ""
                myReturn.Kennzeichen = ""
                myReturn.LauflFormat = ""
                myReturn.Kontrollort = ""
                myReturn.Kurzbezeichnung = ""

                GetDetails = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' PositionID holds the AbfahrtskontrollePositionen ID, and AbfahrtskontrolleID the header
        ''' it belongs to; the Aufgabe fields come from the joined task row.
        ''' </summary>
        Public Structure Position_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public PositionID As Integer
            Public AbfahrtskontrolleID As Integer
            Public AufgabeID As Integer
            Public AufgabeKurzbezeichnung As String
            Public AufgabeBeschreibung As String
            Public AufgabePriorität As String
            Public AufgabePflicht As Boolean
            Public Erledigt As Boolean
            Public ErledigtDatum As Date
            Public Ergebnis As Boolean
            Public Zusatzangabe As String
            Public MangelID As Integer
            Public Bemerkung As String
        End Structure

        'ABFAHRTSKONTROLLEN-POSITIONEN-------------------------------------------------

        Public Function GetPositions(ByVal ID As Integer, ByVal User As String) As Position_Response()
            ' GetPositions lists all positions of header ID together with their task texts, after
            ' ValidateRight grants frmPersonalAbfahrtskontrollen, using the same header-plus-rows
            ' array layout as the other lists.
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                ' The inner join drops a position whose task row does not exist. There is no ORDER
                ' BY, so rows come back in whatever order the server chooses.
                mySQL = "SELECT AbfahrtskontrollePositionen.ID, AbfahrtskontrollePositionen.AbfahrtskontrolleID, AbfahrtskontrollePositionen.AbfahrtskontrolleAufgabeID, AbfahrtskontrolleAufgaben.Kurzbezeichnung, AbfahrtskontrolleAufgaben.Beschreibung, AbfahrtskontrolleAufgaben.Priorität, AbfahrtskontrolleAufgaben.Pflicht, AbfahrtskontrollePositionen.Erledigt, AbfahrtskontrollePositionen.ErledigtDatum, AbfahrtskontrollePositionen.Ergebnis, AbfahrtskontrollePositionen.Zusatzangabe, AbfahrtskontrollePositionen.MangelID, AbfahrtskontrollePositionen.Bemerkung FROM AbfahrtskontrolleAufgaben INNER JOIN AbfahrtskontrollePositionen ON AbfahrtskontrolleAufgaben.ID = AbfahrtskontrollePositionen.AbfahrtskontrolleAufgabeID WHERE AbfahrtskontrollePositionen.AbfahrtskontrolleID=" & Str(ID)

                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    Dim myDT As System.Data.DataTable
                    myDT = mydb.FillDataTable(mySQL)

                    If myDT.Rows.Count > 0 Then
                        Dim myReturn(myDT.Rows.Count) As Position_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 303

                        myReturn(0).AufgabeKurzbezeichnung = ""
                        myReturn(0).AufgabeBeschreibung = ""
                        myReturn(0).AufgabePriorität = ""
                        myReturn(0).Zusatzangabe = ""
                        myReturn(0).Bemerkung = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 303
                            myReturn(i).Index = i
                            myReturn(i).PositionID = myDT.Rows((i - 1)).Item("ID")
                            myReturn(i).AbfahrtskontrolleID = myDT.Rows((i - 1)).Item("AbfahrtskontrolleID")
                            myReturn(i).AufgabeID = myDT.Rows((i - 1)).Item("AbfahrtskontrolleAufgabeID")
                            myReturn(i).AufgabeKurzbezeichnung = myDT.Rows((i - 1)).Item("Kurzbezeichnung").ToString
                            myReturn(i).AufgabeBeschreibung = myDT.Rows((i - 1)).Item("Beschreibung").ToString
                            myReturn(i).AufgabePriorität = myDT.Rows((i - 1)).Item("Priorität").ToString
                            myReturn(i).AufgabePflicht = myDT.Rows((i - 1)).Item("Pflicht")
                            myReturn(i).Erledigt = myDT.Rows((i - 1)).Item("Erledigt")
                            ' A NULL ErledigtDatum leaves the field at the default Date.
                            If Not myDT.Rows((i - 1)).Item("ErledigtDatum") Is System.DBNull.Value Then
                                myReturn(i).ErledigtDatum = myDT.Rows((i - 1)).Item("ErledigtDatum").ToString
                            End If
                            myReturn(i).Ergebnis = myDT.Rows((i - 1)).Item("Ergebnis")
                            myReturn(i).Zusatzangabe = myDT.Rows((i - 1)).Item("Zusatzangabe").ToString
                            myReturn(i).MangelID = myDT.Rows((i - 1)).Item("MangelID")
                            myReturn(i).Bemerkung = myDT.Rows((i - 1)).Item("Bemerkung").ToString

                        Next

                        ' MessageID 303 for rows and 304 for none, the same codes GetList and
                        ' GetPatternList use.
                        GetPositions = myReturn
                    Else
                        Dim myReturn(0) As Position_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 304

                        myReturn(0).AufgabeKurzbezeichnung = ""
                        myReturn(0).AufgabeBeschreibung = ""
                        myReturn(0).AufgabePriorität = ""
                        myReturn(0).Zusatzangabe = ""
                        myReturn(0).Bemerkung = ""

                        GetPositions = myReturn
                    End If
                Else
                    Dim myReturn(0) As Position_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).AufgabeKurzbezeichnung = ""
                    myReturn(0).AufgabeBeschreibung = ""
                    myReturn(0).AufgabePriorität = ""
                    myReturn(0).Zusatzangabe = ""
                    myReturn(0).Bemerkung = ""

                    GetPositions = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As Position_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2

                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""
                myReturn(0).Zusatzangabe = ""
                myReturn(0).Bemerkung = ""

                GetPositions = myReturn

            Catch ex As Exception
                Dim myReturn(0) As Position_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""
                myReturn(0).Zusatzangabe = ""
                myReturn(0).Bemerkung = ""

                GetPositions = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for GetPositions, checking the same frmPersonalAbfahrtskontrollen right
        ''' as the instance method.
        ''' </summary>
        Public Shared Function GetPositions(ByVal ConnectionString As String, ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Position_Response()
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim departureControl As New DepartureControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    GetPositions = departureControl.GetPositions(ID, User)
                Else
                    Dim myReturn(0) As Position_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).AufgabeKurzbezeichnung = ""
                    myReturn(0).AufgabeBeschreibung = ""
                    myReturn(0).AufgabePriorität = ""
                    myReturn(0).Zusatzangabe = ""
                    myReturn(0).Bemerkung = ""

                    GetPositions = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As Position_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).AufgabeKurzbezeichnung = ""
                myReturn(0).AufgabeBeschreibung = ""
                myReturn(0).AufgabePriorität = ""
                myReturn(0).Zusatzangabe = ""
                myReturn(0).Bemerkung = ""

                GetPositions = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

        'ABFAHRTSKONTROLLENDOKUMENTE---------------------------------------------------

        Public Function CreateDepartureControlDocument(ByVal AbfahrtskontrolleID As Integer, ByVal Bezeichnung As String, ByVal Dateiname As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal Base64Stream As String, ByVal User As String) As Database.Insert_Response
            ' CreateDepartureControlDocument checks the right, reads the target folder from a
            ' parameter, rejects file names that resolve outside that folder, decodes Base64Stream
            ' into the file, then inserts an AbfahrtskontrolleDokumente row pointing to it and
            ' returns the new ID in Identity.
            Dim Registration As New Registration(mydb)
            ' Parameter and Registration share mydb; Files is created without a Database because
            ' it only touches the file system.
            Dim Parameter As New Parameter(mydb)
            Dim Files As New Files
            Try
                Dim myResponse As General_Response
                Dim myParameterResponse As Parameter.Parameter_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    ' GetParameter(8003) supplies the folder in its Text; if that lookup fails,
                    ' its status passes through and no file is written.
                    myParameterResponse = Parameter.GetParameter(8003)
                    If myParameterResponse.IsSuccessful Then
                        Dim myFilePath As String = myParameterResponse.Text
                        ' The trailing backslash makes plain concatenation form a path: "C:\Docs"
                        ' plus "a.pdf" gives "C:\Docs\a.pdf" instead of "C:\Docsa.pdf".
                        If Not myFilePath.EndsWith("\") Then
                            myFilePath = myFilePath & "\"
                        End If

                        ' GetFullPath resolves "." and ".." segments, so both paths are compared
                        ' in their final form; a name with characters the path API rejects throws
                        ' here and ends in the general catch.
                        Dim myBasePath As String = System.IO.Path.GetFullPath(myFilePath)
                        Dim myTargetPath As String = System.IO.Path.GetFullPath(myFilePath & Dateiname)
                        ' OrdinalIgnoreCase matches Windows path comparison. With base "C:\Docs\",
                        ' the name "..\x.pdf" resolves to "C:\x.pdf" and fails the prefix test,
                        ' while an empty name resolves to the base itself and fails the length
                        ' test.
                        If Not myTargetPath.StartsWith(myBasePath, StringComparison.OrdinalIgnoreCase) OrElse myTargetPath.Length <= myBasePath.Length Then
                            ' The exception is caught below, so the caller receives IsSuccessful
                            ' False, MessageID -1 and this message.
                            Throw New ArgumentException("Invalid file name: " & Dateiname)
                        End If

                        ' The file is written before the row is inserted; if the insert then
                        ' fails, its error is returned and the written file stays in the folder.
                        myResponse = Files.WriteBase64StreamToFile(Base64Stream, myFilePath & Dateiname)

                        If myResponse.IsSuccessful Then
                            Dim myDatum As String
                            If Datum = CDate("00:00:00") Then
                                myDatum = "NULL, '"
                            Else
                                myDatum = "'" & Datum.ToString("s") & "', '"
                            End If

                            ' Pfad stores the folder and name as concatenated, not the resolved
                            ' full path; GetDepartureControlDocuments later reads the file back
                            ' from this value.
                            mySQL = "INSERT INTO AbfahrtskontrolleDokumente (AbfahrtskontrolleID, Bezeichnung, Pfad, PersonalID, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & AbfahrtskontrolleID & "', '" & Replace(Bezeichnung, "'", "''") & "', '" & Replace(myFilePath & Dateiname, "'", "''") & "', '" & PersonalID & "', " & myDatum & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"

                            myResponse = mydb.ExecuteSQL(mySQL)

                            ' Same @@IDENTITY sequence as the header insert; the value is kept
                            ' only when the insert succeeded.
                            Dim myReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                            myReader.Read()
                            If myResponse.IsSuccessful Then CreateDepartureControlDocument.Identity = myReader("ID")
                            myReader.Close()

                            ' Success reports MessageID 600; update and delete use 601 and 602.
                            If myResponse.IsSuccessful Then
                                CreateDepartureControlDocument.IsSuccessful = True
                                CreateDepartureControlDocument.Message = "Fault successfully created"
                                CreateDepartureControlDocument.MessageID = 600
                            Else
                                CreateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                                CreateDepartureControlDocument.Message = myResponse.Message
                                CreateDepartureControlDocument.MessageID = myResponse.MessageID
                            End If
                        Else
                            ' A failed file write returns the write's status, and no row is
                            ' inserted.
                            CreateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                            CreateDepartureControlDocument.Message = myResponse.Message
                            CreateDepartureControlDocument.MessageID = myResponse.MessageID
                        End If
                    Else
                        ' The parameter lookup's own status, text and ID are returned when the
                        ' folder cannot be read.
                        CreateDepartureControlDocument.IsSuccessful = myParameterResponse.IsSuccessful
                        CreateDepartureControlDocument.Message = myParameterResponse.Message
                        CreateDepartureControlDocument.MessageID = myParameterResponse.MessageID
                    End If
                Else
                    CreateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    CreateDepartureControlDocument.Message = myResponse.Message
                    CreateDepartureControlDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                ' This method has no separate SqlException catch, so SQL failures also come back
                ' as MessageID -1.
                CreateDepartureControlDocument.IsSuccessful = False
                CreateDepartureControlDocument.Message = ex.Message
                CreateDepartureControlDocument.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for storing a document; the Base64 content and file name are forwarded
        ''' to the instance method unchanged, and DeviceID serves only the permission check.
        ''' </summary>
        Public Shared Function CreateDepartureControlDocument(ByVal ConnectionString As String, ByVal AbfahrtskontrolleID As Integer, ByVal Bezeichnung As String, ByVal Dateiname As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal Base64Stream As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Database.Insert_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim myResponse As General_Response
            Dim departureControl As New DepartureControl(db)
            Try
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    CreateDepartureControlDocument = departureControl.CreateDepartureControlDocument(AbfahrtskontrolleID, Bezeichnung, Dateiname, PersonalID, Datum, Base64Stream, User)
                Else
                    CreateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    CreateDepartureControlDocument.Message = myResponse.Message
                    CreateDepartureControlDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                CreateDepartureControlDocument.IsSuccessful = False
                CreateDepartureControlDocument.Message = ex.Message
                CreateDepartureControlDocument.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Changes Bezeichnung, PersonalID and Datum of document row ID; Pfad and the file on disk
        ''' are not touched.
        ''' </summary>
        Public Function UpdateDepartureControlDocument(ByVal ID As Integer, ByVal Bezeichnung As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String) As General_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response

                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then

                    ' The If operator evaluates only the branch it chooses, so an unset Datum
                    ' yields "Datum=NULL" and any other value yields the quoted ISO 8601 form.
                    Dim mySQL As String = "UPDATE AbfahrtskontrolleDokumente SET Bezeichnung='" & Replace(Bezeichnung, "'", "''") & "', PersonalID='" & PersonalID & " ', Datum=" & If(Datum = CDate("00:00:00"), "NULL", "'" & Datum.ToString("s") & "'") & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ID=" & ID

                    myResponse = mydb.ExecuteSQL(mySQL)

                    ' Success reports MessageID 601; the number of changed rows is not checked.
                    If myResponse.IsSuccessful Then
                        UpdateDepartureControlDocument.IsSuccessful = True
                        UpdateDepartureControlDocument.Message = "Fault successfully updated"
                        UpdateDepartureControlDocument.MessageID = 601
                    Else
                        UpdateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                        UpdateDepartureControlDocument.Message = myResponse.Message
                        UpdateDepartureControlDocument.MessageID = myResponse.MessageID
                    End If
                Else
                    UpdateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    UpdateDepartureControlDocument.Message = myResponse.Message
                    UpdateDepartureControlDocument.MessageID = myResponse.MessageID
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                UpdateDepartureControlDocument.IsSuccessful = False
                UpdateDepartureControlDocument.Message = ex1.Message
                UpdateDepartureControlDocument.MessageID = -2
            Catch ex As Exception
                UpdateDepartureControlDocument.IsSuccessful = False
                UpdateDepartureControlDocument.Message = ex.Message
                UpdateDepartureControlDocument.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for updating a document's description, person and date.
        ''' </summary>
        Public Shared Function UpdateDepartureControlDocument(ByVal ConnectionString As String, ByVal ID As Integer, ByVal Bezeichnung As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim myResponse As General_Response
            Dim departureControl As New DepartureControl(db)
            Try
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    UpdateDepartureControlDocument = departureControl.UpdateDepartureControlDocument(ID, Bezeichnung, PersonalID, Datum, User)
                Else
                    UpdateDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    UpdateDepartureControlDocument.Message = myResponse.Message
                    UpdateDepartureControlDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                UpdateDepartureControlDocument.IsSuccessful = False
                UpdateDepartureControlDocument.Message = ex.Message
                UpdateDepartureControlDocument.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes row ID from AbfahrtskontrolleDokumente; this code does not remove the file that
        ''' its Pfad points to.
        ''' </summary>
        Public Function DeleteDepartureControlDocument(ByVal ID As Integer, ByVal User As String) As General_Response
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response

                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    ' Str adds a leading space, e.g. "WHERE ID= 42", which SQL accepts.
                    Dim mySQL As String = "DELETE FROM AbfahrtskontrolleDokumente WHERE ID=" & Str(ID)

                    myResponse = mydb.ExecuteSQL(mySQL)

                    If myResponse.IsSuccessful Then
                        DeleteDepartureControlDocument.IsSuccessful = True
                        DeleteDepartureControlDocument.Message = "Fault successfully deleted"
                        DeleteDepartureControlDocument.MessageID = 602
                    Else
                        DeleteDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                        DeleteDepartureControlDocument.Message = myResponse.Message
                        DeleteDepartureControlDocument.MessageID = myResponse.MessageID
                    End If
                Else
                    DeleteDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    DeleteDepartureControlDocument.Message = myResponse.Message
                    DeleteDepartureControlDocument.MessageID = myResponse.MessageID
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                DeleteDepartureControlDocument.IsSuccessful = False
                DeleteDepartureControlDocument.Message = ex1.Message
                DeleteDepartureControlDocument.MessageID = -2
            Catch ex As Exception
                DeleteDepartureControlDocument.IsSuccessful = False
                DeleteDepartureControlDocument.Message = ex.Message
                DeleteDepartureControlDocument.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for deleting a document row.
        ''' </summary>
        Public Shared Function DeleteDepartureControlDocument(ByVal ConnectionString As String, ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim myResponse As General_Response
            Dim departureControl As New DepartureControl(db)
            Try
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    DeleteDepartureControlDocument = departureControl.DeleteDepartureControlDocument(ID, User)
                Else
                    DeleteDepartureControlDocument.IsSuccessful = myResponse.IsSuccessful
                    DeleteDepartureControlDocument.Message = myResponse.Message
                    DeleteDepartureControlDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                DeleteDepartureControlDocument.IsSuccessful = False
                DeleteDepartureControlDocument.Message = ex.Message
                DeleteDepartureControlDocument.MessageID = -1
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns document entries, each with a thumbnail and optionally the full file content as
        ''' Base64, after ValidateRight grants frmPersonalAbfahrtskontrollen.
        ''' </summary>
        Public Function GetDepartureControlDocuments(ByVal ID As Integer, ByVal AbfahrtskontrolleID As Integer, ByVal NoBase64Stream As Boolean, ByVal User As String) As Files.Base64File_Response()
            Dim Registration As New Registration(mydb)
            Dim myResponse As General_Response
            Dim Files As New Files
            Try
                Dim mySQL As String = ""
                ' AbfahrtskontrolleID above zero selects every document of that header and ignores
                ' ID; otherwise ID selects one document. With AbfahrtskontrolleID 0 and ID 0, the
                ' query looks for document ID 0.
                If AbfahrtskontrolleID > 0 Then
                    ' The left outer join keeps documents whose PersonalID matches no Personal
                    ' row; their FahrerName is NULL and becomes an empty PersonalName.
                    mySQL = "SELECT AbfahrtskontrolleDokumente.*, Personal.FahrerName FROM AbfahrtskontrolleDokumente LEFT OUTER JOIN Personal ON AbfahrtskontrolleDokumente.PersonalID = Personal.ID WHERE AbfahrtskontrolleDokumente.AbfahrtskontrolleID=" & Str(AbfahrtskontrolleID)
                Else
                    mySQL = "SELECT AbfahrtskontrolleDokumente.*, Personal.FahrerName FROM AbfahrtskontrolleDokumente LEFT OUTER JOIN Personal ON AbfahrtskontrolleDokumente.PersonalID = Personal.ID WHERE AbfahrtskontrolleDokumente.ID=" & Str(ID)
                End If


                myResponse = Registration.ValidateRight(User, "frmPersonalAbfahrtskontrollen")
                If myResponse.IsSuccessful Then
                    Dim myDT As System.Data.DataTable

                    myDT = mydb.FillDataTable(mySQL)

                    If myDT.Rows.Count > 0 Then
                        ' Header element first, then one element per document; these lists use
                        ' MessageID 603 for rows and 604 for none.
                        Dim myReturn(myDT.Rows.Count) As Files.Base64File_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 603

                        myReturn(0).Bezeichnung = ""
                        myReturn(0).Pfad = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Thumbnail = ""
                        myReturn(0).Base64Stream = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 603
                            myReturn(i).Index = i
                            ' Identity carries the document's row ID, the same value
                            ' CreateDepartureControlDocument returned in Identity.
                            myReturn(i).Identity = myDT.Rows((i - 1)).Item("ID")
                            myReturn(i).Bezeichnung = myDT.Rows((i - 1)).Item("Bezeichnung").ToString
                            myReturn(i).Pfad = myDT.Rows((i - 1)).Item("Pfad").ToString
                            myReturn(i).PersonalID = myDT.Rows((i - 1)).Item("PersonalID")
                            ' PersonalName is filled from the joined FahrerName column.
                            myReturn(i).PersonalName = myDT.Rows((i - 1)).Item("FahrerName").ToString
                            If Not myDT.Rows((i - 1)).Item("Datum") Is System.DBNull.Value Then
                                myReturn(i).Datum = myDT.Rows((i - 1)).Item("Datum")
                            End If
                            ' Each row reads its file from Pfad for the thumbnail, and, unless
                            ' NoBase64Stream is set, a second time for the full Base64 content;
                            ' passing True keeps the response to thumbnails.
                            myReturn(i).Thumbnail = Files.ThumbnailFromFileToBase64Stream(myDT.Rows((i - 1)).Item("Pfad").ToString)
                            If Not NoBase64Stream Then
                                myReturn(i).Base64Stream = Files.ReadFromFileToBase64Stream(myDT.Rows((i - 1)).Item("Pfad").ToString)
                            Else
                                myReturn(i).Base64Stream = ""
                            End If
                        Next

                        GetDepartureControlDocuments = myReturn
                    Else
                        Dim myReturn(0) As Files.Base64File_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 604
                        myReturn(0).Bezeichnung = ""
                        myReturn(0).Pfad = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Thumbnail = ""
                        myReturn(0).Base64Stream = ""

                        GetDepartureControlDocuments = myReturn
                    End If

                Else
                    Dim myReturn(0) As Files.Base64File_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).Bezeichnung = ""
                    myReturn(0).Pfad = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Thumbnail = ""
                    myReturn(0).Base64Stream = ""

                    GetDepartureControlDocuments = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As Files.Base64File_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2

                myReturn(0).Bezeichnung = ""
                myReturn(0).Pfad = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Thumbnail = ""
                myReturn(0).Base64Stream = ""

                GetDepartureControlDocuments = myReturn
            Catch ex As Exception
                Dim myReturn(0) As Files.Base64File_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).Bezeichnung = ""
                myReturn(0).Pfad = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Thumbnail = ""
                myReturn(0).Base64Stream = ""

                GetDepartureControlDocuments = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for document lists; ID, AbfahrtskontrolleID and NoBase64Stream are
        ''' forwarded unchanged, so the same selection rule applies.
        ''' </summary>
        Public Shared Function GetDepartureControlDocuments(ByVal ConnectionString As String, ByVal ID As Integer, ByVal AbfahrtskontrolleID As Integer, ByVal NoBase64Stream As Boolean, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Files.Base64File_Response()
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim myResponse As General_Response
            Dim departureControl As New DepartureControl(db)
            Try
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalAbfahrtskontrollen", DeviceID)
                If myResponse.IsSuccessful Then
                    GetDepartureControlDocuments = departureControl.GetDepartureControlDocuments(ID, AbfahrtskontrolleID, NoBase64Stream, User)
                Else
                    Dim myReturn(0) As Files.Base64File_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).Bezeichnung = ""
                    myReturn(0).Pfad = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Thumbnail = ""
                    myReturn(0).Base64Stream = ""

                    GetDepartureControlDocuments = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As Files.Base64File_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).Bezeichnung = ""
                myReturn(0).Pfad = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Thumbnail = ""
                myReturn(0).Base64Stream = ""

                GetDepartureControlDocuments = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' RFID driver's licence checks: recording a scanned check, storing the raw scan as a file, and
    ''' listing due dates per driver.
    ''' </summary>
    Public Class DriverLicenseControl

        ''' <summary>
        ''' Used by every instance method for SQL and parameter lookups; the instance does not
        ''' dispose it.
        ''' </summary>
        Private mydb As Database

        ''' <summary>
        ''' Stores the Database as given; the Shared overloads dispose it when their call ends.
        ''' </summary>
        Public Sub New(ByVal db As Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        'FÜHRERSCHEINKONTROLLEN---------------------------------------------------------

        Public Structure DriverLicenseControl_Response
            ''' <summary>
            ''' For SendDriverLicenseCheck, the fields after MessageID are filled only on success,
            ''' from the abfr_pfskontrollen row matching the scanned value; otherwise the strings
            ''' stay empty and the other fields keep their defaults.
            ''' </summary>
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public PersonalID As Integer
            Public FahrerNr As String
            Public FahrerName As String
            Public Intervall As Integer
            Public LetztePrüfung As Date
            Public NächstePrüfung As Date
            Public FälligIn As Integer
        End Structure

        ''' <summary>
        ''' Takes a semicolon-separated string of exactly four fields, looks up field 0 in
        ''' PersonalRFIDFührerschein for staff with Aktuell=0, inserts a
        ''' PersonalFührerscheinkontrollen row, and returns that person's values from
        ''' abfr_pfskontrollen. No user is passed and no right is checked here; the only check is in
        ''' the Shared overload.
        ''' </summary>
        Public Function SendDriverLicenseCheck(ByVal sCSV As String) As DriverLicenseControl_Response
            Try
                ' Set first so every exit, including the early GoTo, returns empty strings rather
                ' than Nothing.
                SendDriverLicenseCheck.FahrerNr = ""
                SendDriverLicenseCheck.FahrerName = ""
                Dim myResults As OleDbDataReader
                Dim mySQL As String

                ' Four fields are expected: value to match, date, time and a text for
                ' LetzterZugriff_Benutzer. "a;b;c;d" passes; a trailing semicolon gives five
                ' fields and an empty string gives one, and both are rejected with MessageID 202.
                Dim myCSV() As String = Split(sCSV, ";")
                If myCSV.Length <> 4 Then
                    SendDriverLicenseCheck.IsSuccessful = False
                    SendDriverLicenseCheck.Message = "CSV array mismatch"
                    SendDriverLicenseCheck.MessageID = 202
                    ' Jumps to the label at the end of the Try, skipping all database work; the
                    ' Finally is empty.
                    GoTo ExitSub
                End If

                '------------------- Kontrolle: gibt es die UID -------------------------------------------------------
                mySQL = "SELECT * FROM PersonalRFIDFührerschein INNER JOIN Personal ON PersonalRFIDFührerschein.PersonalNr=Personal.ID WHERE RFIDFührerschein='" & Replace(myCSV(0), "'", "''") & "' AND Personal.Aktuell=0"
                ' The join to Personal with Aktuell=0 ignores RFID values belonging to staff whose
                ' Aktuell flag is set.
                myResults = mydb.FillSqlDataReader(mySQL)

                ' Only the first matching row is read; its PersonalNr becomes the person of the
                ' new check row.
                If myResults.HasRows Then
                    '-------------------- SQL-Command --------------------------------------------------------------------
                    myResults.Read()
                    ' Date and time are joined and parsed by CDate using the current culture, then
                    ' written in ISO 8601 form; text that does not parse throws and ends as
                    ' MessageID -1. Bemerkung is a fixed text, and field 3 goes into
                    ' LetzterZugriff_Benutzer, the column GetDriverLicenseAnalysis filters by.
                    mySQL = "INSERT INTO PersonalFührerscheinkontrollen (PersonalNr, Kontrollzeitpunkt, Bemerkung, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & myResults("PersonalNr") & "', '" & CDate(myCSV(1) & " " & myCSV(2)).ToString("s") & "', 'FS-KONTROLLE ERFOLGREICH', '" & Replace(myCSV(3), "'", "''") & "', '" & Now().ToString("s") & "')"

                    '-------------------- Aktion -------------------------------------------------------------------------
                    Dim myResponse As General_Response = mydb.ExecuteSQL(mySQL)
                    ' An inserted check reports MessageID 200.
                    If myResponse.IsSuccessful Then
                        SendDriverLicenseCheck.IsSuccessful = True
                        SendDriverLicenseCheck.Message = "CSV sucessfully processed"
                        SendDriverLicenseCheck.MessageID = 200
                    Else
                        SendDriverLicenseCheck.IsSuccessful = myResponse.IsSuccessful
                        SendDriverLicenseCheck.Message = myResponse.Message
                        SendDriverLicenseCheck.MessageID = myResponse.MessageID
                    End If
                Else
                    ' No active staff member with that value: MessageID 201, and nothing is
                    ' inserted.
                    SendDriverLicenseCheck.IsSuccessful = False
                    SendDriverLicenseCheck.Message = "No matching UID"
                    SendDriverLicenseCheck.MessageID = 201
                End If

                ' The first reader must be closed before myResults is reused for the second query.
                myResults.Close()

                '-------------------- Rückgabe der Verarbeitung ------------------------------------------------------

                If SendDriverLicenseCheck.IsSuccessful Then
                    ' Runs only after a successful insert, so the returned dates and FälligIn
                    ' already reflect the check just recorded, as far as the view computes them
                    ' from PersonalFührerscheinkontrollen.
                    myResults = mydb.FillSqlDataReader("SELECT * FROM abfr_pfskontrollen WHERE RFIDFührerschein='" & Replace(myCSV(0), "'", "''") & "'")

                    If myResults.HasRows Then
                        myResults.Read()
                        ' PersonalID comes from the view's ID column; if the view has no row,
                        ' success is still reported but the driver fields stay empty.
                        SendDriverLicenseCheck.PersonalID = myResults("ID")
                        SendDriverLicenseCheck.FahrerNr = myResults("FahrerNr").ToString
                        SendDriverLicenseCheck.FahrerName = myResults("FahrerName").ToString
                        SendDriverLicenseCheck.Intervall = myResults("Intervall")
                        ' NULL dates leave the fields at the default Date.
                        If Not myResults("LetztePrüfung") Is System.DBNull.Value Then
                            SendDriverLicenseCheck.LetztePrüfung = myResults("LetztePrüfung")
                        End If
                        If Not myResults("NächstePrüfung") Is System.DBNull.Value Then
                            SendDriverLicenseCheck.NächstePrüfung = myResults("NächstePrüfung")
                        End If
                        SendDriverLicenseCheck.FälligIn = myResults("FälligIn")
                    End If
                    myResults.Close()
                End If

' Target of both GoTo statements; execution continues past the Try with the result as set so far.
ExitSub:

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                ' A SqlException clears the driver strings again, since they may already have been
                ' filled before the failure.
                SendDriverLicenseCheck.IsSuccessful = False
                SendDriverLicenseCheck.Message = ex1.Message
                SendDriverLicenseCheck.MessageID = -2
                SendDriverLicenseCheck.FahrerNr = ""
                SendDriverLicenseCheck.FahrerName = ""
            Catch ex As Exception
                SendDriverLicenseCheck.IsSuccessful = False
                SendDriverLicenseCheck.Message = ex.Message
                SendDriverLicenseCheck.MessageID = -1
                SendDriverLicenseCheck.FahrerNr = ""
                SendDriverLicenseCheck.FahrerName = ""
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for RFID checks: checks User, Password and DeviceID against
        ''' frmPersonalFührerscheinkontrolle, then passes the raw CSV on.
        ''' </summary>
        Public Shared Function SendDriverLicenseCheck(ByVal ConnectionString As String, ByVal CSV As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As DriverLicenseControl_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim driverLicenseControl As New DriverLicenseControl(db)
            Try
                Dim myResponse As General_Response
                ' This right name is singular and differs from the plural one
                ' GetDriverLicenseAnalysis checks, so the two operations can be granted
                ' separately.
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalFührerscheinkontrolle", DeviceID)
                If myResponse.IsSuccessful Then
                    SendDriverLicenseCheck = driverLicenseControl.SendDriverLicenseCheck(CSV)
                Else
                    SendDriverLicenseCheck.IsSuccessful = myResponse.IsSuccessful
                    SendDriverLicenseCheck.Message = myResponse.Message
                    SendDriverLicenseCheck.MessageID = myResponse.MessageID
                    SendDriverLicenseCheck.FahrerNr = ""
                    SendDriverLicenseCheck.FahrerName = ""
                End If
            Catch ex As Exception
                SendDriverLicenseCheck.IsSuccessful = False
                SendDriverLicenseCheck.Message = ex.Message
                SendDriverLicenseCheck.MessageID = -1
                SendDriverLicenseCheck.FahrerNr = ""
                SendDriverLicenseCheck.FahrerName = ""
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Stores the raw CSV string as a file in the folder named by parameter 8007 instead of
        ''' recording a check in the database; no right is checked here, only in the Shared
        ''' overload.
        ''' </summary>
        Public Function WriteFileDriverLicenseCheck(ByVal sCSV As String) As DriverLicenseControl_Response
            Dim myParameter As New Parameter(mydb)
            Try
                '----------------------- Verzeichnis ermitteln --------------------------------------------------------
                Dim myResponse As General_Response
                Dim myParameterResponse As Parameter.Parameter_Response
                Dim Files As New Files
                ' Preset so every exit returns empty strings in these fields.
                WriteFileDriverLicenseCheck.FahrerNr = ""
                WriteFileDriverLicenseCheck.FahrerName = ""

                '-------------------- Kontrolle: CSV-Länge ------------------------------------------------------------
                Dim myCSV() As String = Split(sCSV, ";")
                ' The same four-field rule as SendDriverLicenseCheck, with the same MessageID 202,
                ' although only the field count is used here.
                If myCSV.Length <> 4 Then
                    WriteFileDriverLicenseCheck.IsSuccessful = False
                    WriteFileDriverLicenseCheck.Message = "CSV array mismatch"
                    WriteFileDriverLicenseCheck.MessageID = 202
                    GoTo ExitSub
                End If

                '-------------------- Verzeichnis aus Parameter holen ------------------------------------------------
                myParameterResponse = myParameter.GetParameter(8007)

                '-------------------- Datei wegschreiben -------------------------------------------------------------

                If myParameterResponse.IsSuccessful Then
                    ' As in the document upload, a trailing backslash is added so the file name
                    ' can be appended directly.
                    Dim myFilePath As String = myParameterResponse.Text
                    If Not myFilePath.EndsWith("\") Then
                        myFilePath = myFilePath & "\"
                    End If

                    ' The name carries the server time to the second, e.g. a call at 14:05:09
                    ' produces a name ending in "_140509.CSV"; the whole unsplit string is
                    ' written.
                    myResponse = Files.WriteStringStreamToFile(sCSV, myFilePath & "RFID_" & (Format(Now(), "yyyyMMdd_HHmmss") & ".CSV"))

                    ' Success reports MessageID 200, the same code a recorded check returns.
                    If myResponse.IsSuccessful Then
                        WriteFileDriverLicenseCheck.IsSuccessful = True
                        WriteFileDriverLicenseCheck.Message = "CSV sucessfully processed"
                        WriteFileDriverLicenseCheck.MessageID = 200
                    Else
                        WriteFileDriverLicenseCheck.IsSuccessful = myResponse.IsSuccessful
                        WriteFileDriverLicenseCheck.Message = myResponse.Message
                        WriteFileDriverLicenseCheck.MessageID = myResponse.MessageID
                    End If
                Else
                    ' If the folder parameter cannot be read, its status passes through and no
                    ' file is written.
                    WriteFileDriverLicenseCheck.IsSuccessful = myParameterResponse.IsSuccessful
                    WriteFileDriverLicenseCheck.Message = myParameterResponse.Message
                    WriteFileDriverLicenseCheck.MessageID = myParameterResponse.MessageID
                End If

ExitSub:
            Catch ex As Exception
                ' Only a general catch exists here; every exception becomes MessageID -1 with
                ' empty driver strings.
                WriteFileDriverLicenseCheck.IsSuccessful = False
                WriteFileDriverLicenseCheck.Message = ex.Message
                WriteFileDriverLicenseCheck.MessageID = -1
                WriteFileDriverLicenseCheck.FahrerNr = ""
                WriteFileDriverLicenseCheck.FahrerName = ""
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for the file variant; it checks frmMobileGeräteFührerscheinkontrolle, a
        ''' different right from the one SendDriverLicenseCheck requires.
        ''' </summary>
        Public Shared Function WriteFileDriverLicenseCheck(ByVal ConnectionString As String, ByVal CSV As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As DriverLicenseControl_Response
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim driverLicenseControl As New DriverLicenseControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmMobileGeräteFührerscheinkontrolle", DeviceID)
                If myResponse.IsSuccessful Then
                    WriteFileDriverLicenseCheck = driverLicenseControl.WriteFileDriverLicenseCheck(CSV)
                Else
                    WriteFileDriverLicenseCheck.IsSuccessful = myResponse.IsSuccessful
                    WriteFileDriverLicenseCheck.Message = myResponse.Message
                    WriteFileDriverLicenseCheck.MessageID = myResponse.MessageID
                    WriteFileDriverLicenseCheck.FahrerNr = ""
                    WriteFileDriverLicenseCheck.FahrerName = ""
                End If
            Catch ex As Exception
                WriteFileDriverLicenseCheck.IsSuccessful = False
                WriteFileDriverLicenseCheck.Message = ex.Message
                WriteFileDriverLicenseCheck.MessageID = -1
                WriteFileDriverLicenseCheck.FahrerNr = ""
                WriteFileDriverLicenseCheck.FahrerName = ""
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Elements 1 and up carry one abfr_pfskontrollen row each; LetzterZugriff_Benutzer is the
        ''' value the ForDeviceID filter compares against.
        ''' </summary>
        Public Structure DriverLicenseAnalysis_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer

            Public PersonalID As Integer
            Public FahrerNr As String
            Public FahrerName As String
            Public Intervall As Integer
            Public LetztePrüfung As Date
            Public NächstePrüfung As Date
            Public FälligIn As Integer
            Public LetzterZugriff_Benutzer As String
        End Structure

        ''' <summary>
        ''' Lists rows of abfr_pfskontrollen, optionally filtered by LetzterZugriff_Benutzer and by
        ''' person ID, after ValidateRight grants frmPersonalFührerscheinkontrollen.
        ''' </summary>
        Public Function GetDriverLicenseAnalysis(ByVal ForDeviceID As String, ByVal ForDriverID As Integer, ByVal SortByField As String, ByVal User As String) As DriverLicenseAnalysis_Response()
            Dim Registration As New Registration(mydb)

            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                myResponse = Registration.ValidateRight(User, "frmPersonalFührerscheinkontrollen")
                If myResponse.IsSuccessful Then
                    '----------------------- Listtyp -----------------------------------------------------------

                    Dim myDT As System.Data.DataTable

                    ' Select Case True runs the first case whose expression is True, so both
                    ' filters combine only in the first case. VB compares Nothing equal to "", so
                    ' a ForDeviceID of Nothing acts as no device filter.
                    Select Case True
                        Case ForDeviceID <> "" And ForDriverID > 0
                            ' ForDeviceID is matched against LetzterZugriff_Benutzer, the column
                            ' SendDriverLicenseCheck fills from CSV field 3 when it inserts a
                            ' check.
                            mySQL = "SELECT * FROM abfr_pfskontrollen WHERE LetzterZugriff_Benutzer='" & Replace(ForDeviceID, "'", "''") & "' AND ID=" & Str(ForDriverID)
                        Case ForDeviceID <> ""
                            mySQL = "SELECT * FROM abfr_pfskontrollen WHERE LetzterZugriff_Benutzer='" & Replace(ForDeviceID, "'", "''") & "'"
                        Case ForDriverID > 0
                            mySQL = "SELECT * FROM abfr_pfskontrollen WHERE ID=" & Str(ForDriverID)
                        Case Else
                            mySQL = "SELECT * FROM abfr_pfskontrollen"
                    End Select

                    '-------------------- Sortierung des Recordsets --------------------------------------------------

                    Select Case SortByField
                        ' Fixed ORDER BY texts only; ID is the second key in every case to give
                        ' ties a fixed order.
                        Case "PersonalID"
                            mySQL = mySQL & " ORDER BY ID"
                        Case "FahrerNr"
                            mySQL = mySQL & " ORDER BY FahrerNr, ID"
                        Case "FahrerName"
                            mySQL = mySQL & " ORDER BY FahrerName, ID"
                        Case "Intervall"
                            mySQL = mySQL & " ORDER BY Intervall, ID"
                        Case "LetztePrüfung"
                            mySQL = mySQL & " ORDER BY LetztePrüfung, ID"
                        Case "LetzterZugriff_Benutzer"
                            mySQL = mySQL & " ORDER BY LetzterZugriff_Benutzer, ID"
                        Case "NächstePrüfung"
                            mySQL = mySQL & " ORDER BY NächstePrüfung, ID"
                        Case "FälligIn"
                            mySQL = mySQL & " ORDER BY FälligIn, ID"
                        ' An unknown or empty SortByField falls back to the same order as
                        ' "FälligIn".
                        Case Else
                            mySQL = mySQL & " ORDER BY FälligIn, ID"
                    End Select

                    '-------------------- Datenzugriff ------------------------------------------------------------

                    myDT = mydb.FillDataTable(mySQL)

                    ' Header first, then rows; analysis lists use MessageID 203 for rows and 204
                    ' for none.
                    If myDT.Rows.Count > 0 Then
                        Dim myReturn(myDT.Rows.Count) As DriverLicenseAnalysis_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "Analysis successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 203

                        myReturn(0).FahrerNr = ""
                        myReturn(0).FahrerName = ""
                        myReturn(0).LetzterZugriff_Benutzer = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "Analysis successful - Row:" & Str(i)
                            myReturn(i).MessageID = 203
                            myReturn(i).Index = i
                            myReturn(i).PersonalID = myDT.Rows((i - 1)).Item("ID")
                            myReturn(i).FahrerNr = myDT.Rows((i - 1)).Item("FahrerNr").ToString
                            myReturn(i).FahrerName = myDT.Rows((i - 1)).Item("FahrerName").ToString
                            ' NULL values leave Intervall and FälligIn at 0 and the dates at the
                            ' default Date.
                            If Not myDT.Rows((i - 1)).Item("Intervall") Is System.DBNull.Value Then
                                myReturn(i).Intervall = myDT.Rows((i - 1)).Item("Intervall")
                            End If
                            If Not myDT.Rows((i - 1)).Item("LetztePrüfung") Is System.DBNull.Value Then
                                myReturn(i).LetztePrüfung = myDT.Rows((i - 1)).Item("LetztePrüfung")
                            End If
                            If Not myDT.Rows((i - 1)).Item("NächstePrüfung") Is System.DBNull.Value Then
                                myReturn(i).NächstePrüfung = myDT.Rows((i - 1)).Item("NächstePrüfung")
                            End If
                            If Not myDT.Rows((i - 1)).Item("FälligIn") Is System.DBNull.Value Then
                                myReturn(i).FälligIn = myDT.Rows((i - 1)).Item("FälligIn")
                            End If
                            myReturn(i).LetzterZugriff_Benutzer = myDT.Rows((i - 1)).Item("LetzterZugriff_Benutzer").ToString
                        Next

                        GetDriverLicenseAnalysis = myReturn
                    Else
                        Dim myReturn(0) As DriverLicenseAnalysis_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "Analysis successful - No records"
                        myReturn(0).MessageID = 204

                        myReturn(0).FahrerNr = ""
                        myReturn(0).FahrerName = ""
                        myReturn(0).LetzterZugriff_Benutzer = ""

                        GetDriverLicenseAnalysis = myReturn
                    End If
                Else
                    Dim myReturn(0) As DriverLicenseAnalysis_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID

                    myReturn(0).FahrerNr = ""
                    myReturn(0).FahrerName = ""
                    myReturn(0).LetzterZugriff_Benutzer = ""

                    GetDriverLicenseAnalysis = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As DriverLicenseAnalysis_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2

                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).LetzterZugriff_Benutzer = ""

                GetDriverLicenseAnalysis = myReturn

            Catch ex As Exception
                Dim myReturn(0) As DriverLicenseAnalysis_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1

                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).LetzterZugriff_Benutzer = ""

                GetDriverLicenseAnalysis = myReturn
            End Try
        End Function

        ''' <summary>
        ''' Web entry point for the analysis list; ForDeviceID is a filter value, separate from the
        ''' DeviceID used for the permission check.
        ''' </summary>
        Public Shared Function GetDriverLicenseAnalysis(ByVal ConnectionString As String, ByVal ForDeviceID As String, ByVal ForDriverID As Integer, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As DriverLicenseAnalysis_Response()
            Dim db As New Database(ConnectionString)
            Dim registration As New Registration(db)
            Dim driverLicenseControl As New DriverLicenseControl(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonalFührerscheinkontrollen", DeviceID)

                If myResponse.IsSuccessful Then
                    GetDriverLicenseAnalysis = driverLicenseControl.GetDriverLicenseAnalysis(ForDeviceID, ForDriverID, SortByField, User)
                Else
                    Dim myReturn(0) As DriverLicenseAnalysis_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).FahrerNr = ""
                    myReturn(0).FahrerName = ""
                    myReturn(0).LetzterZugriff_Benutzer = ""

                    GetDriverLicenseAnalysis = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As DriverLicenseAnalysis_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).FahrerNr = ""
                myReturn(0).FahrerName = ""
                myReturn(0).LetzterZugriff_Benutzer = ""

                GetDriverLicenseAnalysis = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Staff master data and drivers' current vehicle assignments.
    ''' </summary>
    Public Class MasterData

        ''' <summary>
        ''' Shared by the instance methods for their queries; the instance does not dispose it.
        ''' </summary>
        Private mydb As Database

        ''' <summary>
        ''' Stores the Database as given; the Shared overloads dispose it when their call ends.
        ''' </summary>
        Public Sub New(ByVal db As Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Header elements fill only status fields and empty strings; Abrechnungssatz, SollProTag,
        ''' Bearbeiter and Fahrer keep 0 or False there.
        ''' </summary>
        Public Structure MasterData_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public PersonalID As Integer
            Public PersonalNr As String
            Public PersonalName As String
            Public Position As String
            Public Abrechnungssatz As Double
            Public SollProTag As Double
            Public Mengeneinheit As String
            Public Sozialversicherungsnummer As String
            Public Personalausweisnummer As String
            Public Adresse As String
            Public Postleitzahl As String
            Public Ort As String
            Public TelefonPrivat As String
            Public TelefonBeruflich As String
            Public TelefonMobil As String
            Public EmailAdresse As String
            Public Bearbeiter As Boolean
            Public Fahrer As Boolean
        End Structure

        ''' <summary>
        ''' Reads one row of abfr_personalliste by ID after ValidateRight grants frmPersonal,
        ''' converting numbers and flags with TryParse so that bad or NULL values become 0 or False
        ''' instead of errors.
        ''' </summary>
        Public Function GetMasterData(ByVal PersonalID As Integer, ByVal User As String) As MasterData_Response
            '--------------------------------- Variablen definieren für Registrierungen-------------------------------------------------------------------
            Dim Registration As New Registration(mydb)
            ' Declared outside the Try so the catch can fill and return it.
            Dim myReturn As MasterData_Response

            Try
                Dim myResponse As General_Response

                myResponse = Registration.ValidateRight(User, "frmPersonal")
                If myResponse.IsSuccessful Then

                    Dim myResults As OleDbDataReader
                    ' Str adds a leading space before the ID, e.g. "WHERE ID= 7".
                    myResults = mydb.FillSqlDataReader("SELECT * FROM abfr_personalliste WHERE ID=" & Str(PersonalID))

                    If myResults.HasRows Then
                        ' Only the first row is read.
                        myResults.Read()
                        myReturn.IsSuccessful = True
                        myReturn.Message = "Data set found for staff" & Str(PersonalID)
                        myReturn.MessageID = 500
                        Dim myPersonalID As Integer = 0
                        ' TryParse sets the target to 0 when parsing fails, so a NULL ID, whose
                        ' ToString is empty, yields PersonalID 0.
                        Integer.TryParse(myResults("ID").ToString, myPersonalID)
                        myReturn.PersonalID = myPersonalID
                        myReturn.PersonalNr = myResults("FahrerNr").ToString
                        myReturn.PersonalName = myResults("FahrerName").ToString
                        myReturn.Position = myResults("Personalkarte").ToString
                        Dim myAWSatz As Double = 0.0
                        ' ToString and Double.TryParse both use the current culture, so a stored
                        ' 12.5 survives the round trip: in a comma-decimal culture it becomes
                        ' "12,5" and parses back to 12.5.
                        Double.TryParse(myResults("AWSatz").ToString, myAWSatz)
                        myReturn.Abrechnungssatz = myAWSatz
                        Dim mySollAW As Double = 0.0
                        Double.TryParse(myResults("SollAW").ToString, mySollAW)
                        myReturn.SollProTag = mySollAW
                        myReturn.Mengeneinheit = myResults("Mengeneinheit").ToString
                        myReturn.Sozialversicherungsnummer = myResults("Sozialversicherungsnummer").ToString
                        myReturn.Personalausweisnummer = myResults("Versicherungsnummer").ToString
                        myReturn.Adresse = myResults("Adresse").ToString
                        myReturn.Postleitzahl = myResults("Postleitzahl").ToString
                        myReturn.Ort = myResults("Ort").ToString
                        myReturn.TelefonPrivat = myResults("TelefonPrivat").ToString
                        myReturn.TelefonBeruflich = myResults("TelefonBeruflich").ToString
                        myReturn.TelefonMobil = myResults("TelefonMobil").ToString
                        myReturn.EmailAdresse = myResults("EmailAdresse").ToString
                        Dim myBearbeiter As Boolean = False
                        ' Boolean.TryParse accepts only "True" or "False" in any letter case; a
                        ' bit column's ToString gives one of these, while NULL or text such as "1"
                        ' leaves the flag False.
                        Boolean.TryParse(myResults("Bearbeiter").ToString, myBearbeiter)
                        myReturn.Bearbeiter = myBearbeiter
                        Dim myFahrer As Boolean = False
                        Boolean.TryParse(myResults("Fahrer").ToString, myFahrer)
                        myReturn.Fahrer = myFahrer
                    Else
                        ' Missing staff row: IsSuccessful False with MessageID 501, against 500
                        ' for a found row.
                        myReturn.IsSuccessful = False
                        myReturn.Message = "No data set found for staff" & Str(PersonalID)
                        myReturn.MessageID = 501
                        myReturn.PersonalNr = ""
                        myReturn.PersonalName = ""
                        myReturn.Position = ""
                        myReturn.Mengeneinheit = ""
                        myReturn.Sozialversicherungsnummer = ""
                        myReturn.Personalausweisnummer = ""
                        myReturn.Adresse = ""
                        myReturn.Postleitzahl = ""
                        myReturn.Ort = ""
                        myReturn.TelefonPrivat = ""
                        myReturn.TelefonBeruflich = ""
                        myReturn.TelefonMobil = ""
                        myReturn.EmailAdresse = ""
                    End If
                Else
                    myReturn.IsSuccessful = myResponse.IsSuccessful
                    myReturn.Message = myResponse.Message
                    myReturn.MessageID = myResponse.MessageID
                    myReturn.PersonalNr = ""
                    myReturn.PersonalName = ""
                    myReturn.Position = ""
                    myReturn.Mengeneinheit = ""
                    myReturn.Sozialversicherungsnummer = ""
                    myReturn.Personalausweisnummer = ""
                    myReturn.Adresse = ""
                    myReturn.Postleitzahl = ""
                    myReturn.Ort = ""
                    myReturn.TelefonPrivat = ""
                    myReturn.TelefonBeruflich = ""
                    myReturn.TelefonMobil = ""
                    myReturn.EmailAdresse = ""
                End If

                ' All non-exception paths return through this assignment.
                GetMasterData = myReturn
            Catch ex As Exception
                ' There is no separate SqlException catch here, so SQL errors also return
                ' MessageID -1.
                myReturn.IsSuccessful = False
                myReturn.Message = ex.Message
                myReturn.MessageID = -1
                myReturn.PersonalNr = ""
                myReturn.PersonalName = ""
                myReturn.Position = ""
                myReturn.Mengeneinheit = ""
                myReturn.Sozialversicherungsnummer = ""
                myReturn.Personalausweisnummer = ""
                myReturn.Adresse = ""
                myReturn.Postleitzahl = ""
                myReturn.Ort = ""
                myReturn.TelefonPrivat = ""
                myReturn.TelefonBeruflich = ""
                myReturn.TelefonMobil = ""
                myReturn.EmailAdresse = ""
                GetMasterData = myReturn
            End Try
        End Function

        ' Webservice
        Public Shared Function GetMasterData(ByVal ConnectionString As String, ByVal PersonalID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response
            '--------------------------------- Variablen definieren ---------------------------------------------------------------------------------------
            Dim db As New Database(ConnectionString)
            ' This Shared GetMasterData is the web entry point: it checks User, Password and
            ' DeviceID against frmPersonal, then reads through a MasterData sharing a Database
            ' that is disposed in Finally.
            Dim registration As New Registration(db)
            Dim masterData As New MasterData(db)
            Try
                '--------------------------------- Funktionalität ausführen -------------------------------------------------------------------------------

                Dim myResponse As General_Response
                ' The instance method checks frmPersonal again with ValidateRight.
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonal", DeviceID)
                If myResponse.IsSuccessful Then
                    '--------------------------------- Datenselektion ------------------------------------------------------------------------------------
                    GetMasterData = masterData.GetMasterData(PersonalID, User)
                Else
                    GetMasterData.IsSuccessful = myResponse.IsSuccessful
                    GetMasterData.Message = myResponse.Message
                    GetMasterData.MessageID = myResponse.MessageID

                    GetMasterData.PersonalNr = ""
                    GetMasterData.PersonalName = ""
                    GetMasterData.Position = ""
                    GetMasterData.Mengeneinheit = ""
                    GetMasterData.Sozialversicherungsnummer = ""
                    GetMasterData.Personalausweisnummer = ""
                    GetMasterData.Adresse = ""
                    GetMasterData.Postleitzahl = ""
                    GetMasterData.Ort = ""
                    GetMasterData.TelefonPrivat = ""
                    GetMasterData.TelefonBeruflich = ""
                    GetMasterData.TelefonMobil = ""
                    GetMasterData.EmailAdresse = ""

                End If
            Catch ex As Exception
                GetMasterData.IsSuccessful = False
                GetMasterData.Message = ex.Message
                GetMasterData.MessageID = -1
                GetMasterData.PersonalNr = ""
                GetMasterData.PersonalName = ""
                GetMasterData.Position = ""
                GetMasterData.Mengeneinheit = ""
                GetMasterData.Sozialversicherungsnummer = ""
                GetMasterData.Personalausweisnummer = ""
                GetMasterData.Adresse = ""
                GetMasterData.Postleitzahl = ""
                GetMasterData.Ort = ""
                GetMasterData.TelefonPrivat = ""
                GetMasterData.TelefonBeruflich = ""
                GetMasterData.TelefonMobil = ""
                GetMasterData.EmailAdresse = ""
            Finally
                db.Dispose()
            End Try
        End Function


        ''' <summary>
        ''' Lists rows of the Personal table, ordered by ID, after ValidateRight grants frmPersonal;
        ''' the flags choose the WHERE clause.
        ''' </summary>
        Public Function GetList(ByVal User As String, Optional ByVal ListDrivers As Boolean = False, Optional ByVal ListUsers As Boolean = False, Optional ByVal ListActive As Boolean = False) As MasterData_Response()
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""

                mySQL = "SELECT * FROM Personal"
                ' With neither ListDrivers nor ListUsers set, ListActive alone lists the active staff
                ' (NOT Aktuell='True'), else all staff are listed. Drivers only filter on Fahrer, users only on
                ' Bearbeiter, and both together require both flags on the same row.
                If ListDrivers OrElse ListUsers Then
                    If ListDrivers AndAlso Not ListUsers Then
                        '-------------------- Filtern: nur Fahrer ---------------------------------------------------------
                        If ListActive Then ' <<<<<<<<< Filter auf "Nicht"
                            ' The Booleans concatenate as text: ListDrivers and ListActive both
                            ' True give " WHERE Fahrer='True' AND NOT Aktuell='True'", then "
                            ' ORDER BY ID".
                            mySQL = mySQL & " WHERE Fahrer='" & ListDrivers & "' AND NOT Aktuell='" & ListActive & "'"
                        Else
                            mySQL = mySQL & " WHERE Fahrer='" & ListDrivers & "'"
                        End If
                    ElseIf Not ListDrivers AndAlso ListUsers Then
                        '-------------------- Filtern: nur Mitarbeiter ----------------------------------------------------
                        If ListActive Then ' <<<<<<<<< Filter auf "Nicht"
                            mySQL = mySQL & " WHERE Bearbeiter='" & ListUsers & "' AND NOT Aktuell='" & ListActive & "'"
                        Else
                            mySQL = mySQL & " WHERE Bearbeiter='" & ListUsers & "'"
                        End If
                    ElseIf ListDrivers AndAlso ListUsers Then
                        '-------------------- Filtern: Fahrer und Mitarbeiter ---------------------------------------------
                        If ListActive Then ' <<<<<<<<< Filter auf "Nicht"
                            mySQL = mySQL & " WHERE Fahrer='" & ListDrivers & "' AND Bearbeiter='" & ListUsers & "' AND NOT Aktuell='" & ListActive & "'"
                        Else
                            mySQL = mySQL & " WHERE Fahrer='" & ListDrivers & "' AND Bearbeiter='" & ListUsers & "'"
                        End If
                    End If
                ElseIf ListActive Then
                    ' Same exclusion written as a literal, since ListActive is known to be True
                    ' here.
                    mySQL = mySQL & " WHERE NOT Aktuell='True'"
                End If

                ' ORDER BY ID is appended in every case, after whatever WHERE clause was chosen.
                mySQL = mySQL & " " & "ORDER BY ID"

                ' The query text is complete before the rights check, but runs only after it
                ' succeeds.
                myResponse = Registration.ValidateRight(User, "frmPersonal")

                If myResponse.IsSuccessful Then
                    Dim myDT As System.Data.DataTable

                    myDT = mydb.FillDataTable(mySQL)

                    If myDT.Rows.Count > 0 Then
                        ' Header plus one element per staff row; these lists use MessageID 502 for
                        ' rows and 503 for none.
                        Dim myReturn(myDT.Rows.Count) As MasterData_Response

                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myReturn(0).MessageID = 502
                        myReturn(0).PersonalNr = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Position = ""
                        myReturn(0).Mengeneinheit = ""
                        myReturn(0).Sozialversicherungsnummer = ""
                        myReturn(0).Personalausweisnummer = ""
                        myReturn(0).Adresse = ""
                        myReturn(0).Postleitzahl = ""
                        myReturn(0).Ort = ""
                        myReturn(0).TelefonPrivat = ""
                        myReturn(0).TelefonBeruflich = ""
                        myReturn(0).TelefonMobil = ""
                        myReturn(0).EmailAdresse = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 502
                            myReturn(i).Index = i
                            Dim myPersonalID As Integer = 0
                            ' The same TryParse conversions as GetMasterData, so bad or NULL
                            ' values become 0 or False rather than failing the whole list.
                            Integer.TryParse(myDT.Rows((i - 1)).Item("ID").ToString, myPersonalID)
                            myReturn(i).PersonalID = myPersonalID
                            myReturn(i).PersonalNr = myDT.Rows((i - 1)).Item("FahrerNr").ToString
                            myReturn(i).PersonalName = myDT.Rows((i - 1)).Item("FahrerName").ToString
                            myReturn(i).Position = myDT.Rows((i - 1)).Item("Personalkarte").ToString
                            Dim myAWSatz As Double = 0.0
                            Double.TryParse(myDT.Rows((i - 1)).Item("AWSatz").ToString, myAWSatz)
                            myReturn(i).Abrechnungssatz = myAWSatz
                            Dim mySollAW As Double = 0.0
                            Double.TryParse(myDT.Rows((i - 1)).Item("SollAW").ToString, mySollAW)
                            myReturn(i).SollProTag = mySollAW
                            myReturn(i).Mengeneinheit = myDT.Rows((i - 1)).Item("Mengeneinheit").ToString
                            myReturn(i).Sozialversicherungsnummer = myDT.Rows((i - 1)).Item("Sozialversicherungsnummer").ToString
                            myReturn(i).Personalausweisnummer = myDT.Rows((i - 1)).Item("Versicherungsnummer").ToString
                            myReturn(i).Adresse = myDT.Rows((i - 1)).Item("Adresse").ToString
                            myReturn(i).Postleitzahl = myDT.Rows((i - 1)).Item("Postleitzahl").ToString
                            myReturn(i).Ort = myDT.Rows((i - 1)).Item("Ort").ToString
                            myReturn(i).TelefonPrivat = myDT.Rows((i - 1)).Item("TelefonPrivat").ToString
                            myReturn(i).TelefonBeruflich = myDT.Rows((i - 1)).Item("TelefonBeruflich").ToString
                            myReturn(i).TelefonMobil = myDT.Rows((i - 1)).Item("TelefonMobil").ToString
                            myReturn(i).EmailAdresse = myDT.Rows((i - 1)).Item("EmailAdresse").ToString
                            Dim myBearbeiter As Boolean = False
                            Boolean.TryParse(myDT.Rows((i - 1)).Item("Bearbeiter").ToString, myBearbeiter)
                            myReturn(i).Bearbeiter = myBearbeiter
                            Dim myFahrer As Boolean = False
                            Boolean.TryParse(myDT.Rows((i - 1)).Item("Fahrer").ToString, myFahrer)
                            myReturn(i).Fahrer = myFahrer
                        Next

                        GetList = myReturn
                    Else
                        Dim myReturn(0) As MasterData_Response

                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 503
                        myReturn(0).PersonalNr = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Position = ""
                        myReturn(0).Mengeneinheit = ""
                        myReturn(0).Sozialversicherungsnummer = ""
                        myReturn(0).Personalausweisnummer = ""
                        myReturn(0).Adresse = ""
                        myReturn(0).Postleitzahl = ""
                        myReturn(0).Ort = ""
                        myReturn(0).TelefonPrivat = ""
                        myReturn(0).TelefonBeruflich = ""
                        myReturn(0).TelefonMobil = ""
                        myReturn(0).EmailAdresse = ""

                        GetList = myReturn
                    End If
                Else
                    Dim myReturn(0) As MasterData_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).PersonalNr = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Position = ""
                    myReturn(0).Mengeneinheit = ""
                    myReturn(0).Sozialversicherungsnummer = ""
                    myReturn(0).Personalausweisnummer = ""
                    myReturn(0).Adresse = ""
                    myReturn(0).Postleitzahl = ""
                    myReturn(0).Ort = ""
                    myReturn(0).TelefonPrivat = ""
                    myReturn(0).TelefonBeruflich = ""
                    myReturn(0).TelefonMobil = ""
                    myReturn(0).EmailAdresse = ""

                    GetList = myReturn
                End If

            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As MasterData_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Position = ""
                myReturn(0).Mengeneinheit = ""
                myReturn(0).Sozialversicherungsnummer = ""
                myReturn(0).Personalausweisnummer = ""
                myReturn(0).Adresse = ""
                myReturn(0).Postleitzahl = ""
                myReturn(0).Ort = ""
                myReturn(0).TelefonPrivat = ""
                myReturn(0).TelefonBeruflich = ""
                myReturn(0).TelefonMobil = ""
                myReturn(0).EmailAdresse = ""

                GetList = myReturn

            Catch ex As Exception
                Dim myReturn(0) As MasterData_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Position = ""
                myReturn(0).Mengeneinheit = ""
                myReturn(0).Sozialversicherungsnummer = ""
                myReturn(0).Personalausweisnummer = ""
                myReturn(0).Adresse = ""
                myReturn(0).Postleitzahl = ""
                myReturn(0).Ort = ""
                myReturn(0).TelefonPrivat = ""
                myReturn(0).TelefonBeruflich = ""
                myReturn(0).TelefonMobil = ""
                myReturn(0).EmailAdresse = ""

                GetList = myReturn
            End Try
        End Function

        ' Webservice
        Public Shared Function GetList(ByVal ConnectionString As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String, Optional ByVal ListDrivers As Boolean = False, Optional ByVal ListUsers As Boolean = False, Optional ByVal ListActive As Boolean = False) As MasterData_Response()
            '--------------------------------- Variablen definieren ---------------------------------------------------------------------------------
            Dim db As New Database(ConnectionString)
            ' Web entry point for the staff list: checks frmPersonal with password and device,
            ' then forwards the three list flags in the same order.
            Dim registration As New Registration(db)
            Dim masterData As New MasterData(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonal", DeviceID)

                If myResponse.IsSuccessful Then
                    GetList = masterData.GetList(User, ListDrivers, ListUsers, ListActive)
                Else
                    Dim myReturn(0) As MasterData_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).PersonalNr = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Position = ""
                    myReturn(0).Mengeneinheit = ""
                    myReturn(0).Sozialversicherungsnummer = ""
                    myReturn(0).Personalausweisnummer = ""
                    myReturn(0).Adresse = ""
                    myReturn(0).Postleitzahl = ""
                    myReturn(0).Ort = ""
                    myReturn(0).TelefonPrivat = ""
                    myReturn(0).TelefonBeruflich = ""
                    myReturn(0).TelefonMobil = ""
                    myReturn(0).EmailAdresse = ""
                    GetList = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As MasterData_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Position = ""
                myReturn(0).Mengeneinheit = ""
                myReturn(0).Sozialversicherungsnummer = ""
                myReturn(0).Personalausweisnummer = ""
                myReturn(0).Adresse = ""
                myReturn(0).Postleitzahl = ""
                myReturn(0).Ort = ""
                myReturn(0).TelefonPrivat = ""
                myReturn(0).TelefonBeruflich = ""
                myReturn(0).TelefonMobil = ""
                myReturn(0).EmailAdresse = ""
                GetList = myReturn
            Finally
                db.Dispose()
            End Try
        End Function

        'ZuordnungFahrerFahrzeug-------------------------------------------------------------------------------------

        Public Structure AssignedVehicles_Response
            ''' <summary>
            ''' Row elements carry one current assignment each; PersonalID, PersonalNr and
            ''' PersonalName repeat the requested person in every row.
            ''' </summary>
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public PersonalID As Integer
            Public PersonalNr As String
            Public PersonalName As String
            Public KFZNr As Integer
            Public Kennzeichen As String
            Public ZeitraumVon As Date
            Public ZeitraumBis As Date
        End Structure

        ''' <summary>
        ''' Lists the vehicles assigned to staff member PersonalID at the current moment, after
        ''' ValidateRight grants frmPersonal.
        ''' </summary>
        Public Function CurrentAssignedVehicles(ByVal PersonalID As Integer, ByVal User As String) As AssignedVehicles_Response()
            Dim Registration As New Registration(mydb)
            Try
                Dim myResponse As General_Response
                Dim mySQL As String = ""
                ' Now is formatted with fixed digits and converted by CONVERT on the server, so
                ' the comparison does not depend on the application's culture. Both bounds are
                ' inclusive, and an assignment with a NULL ZeitraumVon or ZeitraumBis fails the
                ' comparison and is not listed. Several overlapping assignments are returned
                ' oldest start first.
                mySQL = "SELECT Personal.ID, Personal.FahrerNr, Personal.FahrerName, Fahrzeuge.KFZNr, Fahrzeuge.Kennzeichen, PersonalFahrzeugZuordnung.ZeitraumVon, PersonalFahrzeugZuordnung.ZeitraumBis FROM Personal INNER JOIN PersonalFahrzeugZuordnung ON Personal.ID = PersonalFahrzeugZuordnung.PersonalNr INNER JOIN Fahrzeuge ON PersonalFahrzeugZuordnung.KFZNr = Fahrzeuge.KFZNr WHERE PersonalFahrzeugZuordnung.ZeitraumVon <= CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "', 102) AND PersonalFahrzeugZuordnung.ZeitraumBis >= CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "', 102) AND Personal.ID =" & Str(PersonalID) & " ORDER BY PersonalFahrzeugZuordnung.ZeitraumVon, PersonalFahrzeugZuordnung.ZeitraumBis"

                myResponse = Registration.ValidateRight(User, "frmPersonal")
                If myResponse.IsSuccessful Then

                    Dim myDT As System.Data.DataTable

                    myDT = mydb.FillDataTable(mySQL)

                    ' Empty results mean the person has no assignment covering the current moment.
                    If myDT.Rows.Count > 0 Then
                        Dim myReturn(myDT.Rows.Count) As AssignedVehicles_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        ' Uses 502 for rows and 503 for none, the same codes as GetList in this
                        ' class.
                        myReturn(0).MessageID = 502
                        myReturn(0).PersonalNr = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Kennzeichen = ""

                        For i As Integer = 1 To myDT.Rows.Count
                            myReturn(i).IsSuccessful = True
                            myReturn(i).Message = "List successful - Row:" & Str(i)
                            myReturn(i).MessageID = 502
                            myReturn(i).Index = i
                            ' ZeitraumVon and ZeitraumBis are never NULL in these rows, because
                            ' the WHERE clause already excludes NULL bounds.
                            myReturn(i).PersonalID = myDT.Rows((i - 1)).Item("ID")
                            myReturn(i).PersonalNr = myDT.Rows((i - 1)).Item("FahrerNr").ToString
                            myReturn(i).PersonalName = myDT.Rows((i - 1)).Item("FahrerName").ToString
                            myReturn(i).KFZNr = myDT.Rows((i - 1)).Item("KFZNr")
                            myReturn(i).Kennzeichen = myDT.Rows((i - 1)).Item("Kennzeichen").ToString
                            myReturn(i).ZeitraumVon = myDT.Rows((i - 1)).Item("ZeitraumVon")
                            myReturn(i).ZeitraumBis = myDT.Rows((i - 1)).Item("ZeitraumBis")
                        Next

                        CurrentAssignedVehicles = myReturn
                    Else
                        Dim myReturn(0) As AssignedVehicles_Response
                        myReturn(0).IsSuccessful = True
                        myReturn(0).Message = "List successful - No records"
                        myReturn(0).MessageID = 503
                        myReturn(0).PersonalNr = ""
                        myReturn(0).PersonalName = ""
                        myReturn(0).Kennzeichen = ""

                        CurrentAssignedVehicles = myReturn
                    End If

                Else
                    Dim myReturn(0) As AssignedVehicles_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).PersonalNr = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Kennzeichen = ""

                    CurrentAssignedVehicles = myReturn
                End If
            Catch ex1 As Microsoft.Data.SqlClient.SqlException
                Dim myReturn(0) As AssignedVehicles_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex1.Message
                myReturn(0).MessageID = -2
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Kennzeichen = ""

                CurrentAssignedVehicles = myReturn

            Catch ex As Exception
                Dim myReturn(0) As AssignedVehicles_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Kennzeichen = ""

                CurrentAssignedVehicles = myReturn
            End Try
        End Function

        ' Webservice
        Public Shared Function CurrentAssignedVehicles(ByVal ConnectionString As String, ByVal PersonalID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As AssignedVehicles_Response()
            '--------------------------------- Variablen definieren ---------------------------------------------------------------------------------
            Dim db As New Database(ConnectionString)
            ' Web entry point for current assignments, checking frmPersonal with password and
            ' device before the instance method checks it again with ValidateRight.
            Dim registration As New Registration(db)
            Dim masterData As New MasterData(db)
            Try
                Dim myResponse As General_Response
                myResponse = registration.ValidateWebservicePermission(User, Password, "frmPersonal", DeviceID)

                If myResponse.IsSuccessful Then
                    CurrentAssignedVehicles = masterData.CurrentAssignedVehicles(PersonalID, User)
                Else
                    Dim myReturn(0) As AssignedVehicles_Response
                    myReturn(0).IsSuccessful = myResponse.IsSuccessful
                    myReturn(0).Message = myResponse.Message
                    myReturn(0).MessageID = myResponse.MessageID
                    myReturn(0).PersonalNr = ""
                    myReturn(0).PersonalName = ""
                    myReturn(0).Kennzeichen = ""
                    CurrentAssignedVehicles = myReturn
                End If
            Catch ex As Exception
                Dim myReturn(0) As AssignedVehicles_Response
                myReturn(0).IsSuccessful = False
                myReturn(0).Message = ex.Message
                myReturn(0).MessageID = -1
                myReturn(0).PersonalNr = ""
                myReturn(0).PersonalName = ""
                myReturn(0).Kennzeichen = ""
                CurrentAssignedVehicles = myReturn
            Finally
                db.Dispose()
            End Try
        End Function
    End Class
End Class
