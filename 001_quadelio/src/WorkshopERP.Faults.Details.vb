' Loads one fault record with its vehicle, staff and free-field values into a Fault_Response,
' either by fault ID or through the lowest-numbered open fault tied to a vehicle's
' departure-control task, and saves an uploaded Base64 document to disk with a MangelDokumente row
' pointing at it. Instance methods run on the instance's mydb after a user-right check. The Shared
' overloads open their own Database from a connection string, check web-service permission with
' password and device ID, call the matching instance method on that database and dispose it in
' Finally. Failures inside the Try blocks come back in the response, not as exceptions.
Imports System.Data.OleDb
Imports Microsoft.Data.SqlClient
Imports System.IO
Imports System.DirectoryServices
Imports System.Text.Json
Imports Microsoft.VisualBasic.FileIO

Partial Public Class WorkshopERP

    Partial Public Class Faults

        ''' <summary>
        ''' Returns all details for a given fault.
        ''' </summary>
        ''' <param name="ID">ID of the MangelKopf database record</param>
        ''' <param name="User">Windows user name of the user requesting the data</param>
        ''' <returns>Structure General.General_Response with error message if not successful.
        ''' Otherwise <c>Fault_Response</c> structure.</returns>
        Public Function GetDetails(ID As Integer, User As String) As WorkshopERP.Faults.Fault_Response

            ' Fault_Response is a structure: the documentation names it one, and it is used
            ' without New while its fields are set directly. Any field a path does not assign
            ' keeps its default value, which is why the failure paths below set the string fields
            ' to "" explicitly.
            Dim myreturn As Fault_Response
            ' Registration works on this instance's mydb, which the caller disposes.
            Dim myreg As General.Registration = New General.Registration(mydb)
            Dim myValidate As General.General_Response
            Dim myreader As OleDbDataReader

            Try

                ' The right is checked only for the form name "frmMangel" and the user name. When
                ' it fails, no query runs and the Else branch further down passes the validation
                ' result through.
                myValidate = myreg.ValidateRight(User, "frmMangel")
                If myValidate.IsSuccessful = True Then
                    ' ID is an Integer, so the concatenation yields only digits and an optional
                    ' minus sign. An ID of 42 builds "SELECT * FROM abfr_maliste WHERE ID=42".
                    myreader = mydb.FillSqlDataReader("SELECT * FROM abfr_maliste WHERE ID=" & ID)
                    ' At most one row is consumed. If the view returned several rows for one ID,
                    ' the later ones are ignored.
                    If myreader.HasRows Then
                        ' HasRows has already guaranteed a row, so this first Read only positions
                        ' the reader on it before any column is accessed.
                        myreader.Read()
                        myreturn.IsSuccessful = True
                        ' Str puts a leading space before non-negative numbers, so ID 42 gives
                        ' "Data set found for fault 42" without an explicit space in the literal.
                        ' A negative ID gives "...fault-42".
                        myreturn.Message = "Data set found for fault" & Str(ID)
                        myreturn.MessageID = 605
                        myreturn.MangelID = myreader("ID")
                        myreturn.KFZNr = myreader("KFZNr")
                        ' Text columns go through ToString, and DBNull.Value.ToString() returns an
                        ' empty string, so a NULL in any of these columns arrives as "" rather
                        ' than failing.
                        myreturn.Kennzeichen = myreader("Kennzeichen").ToString
                        myreturn.Hersteller = myreader("Hersteller").ToString
                        ' Field and column names differ here: the column Typ fills Modell. Keep
                        ' both sides in step when renaming either one.
                        myreturn.Modell = myreader("Typ").ToString
                        myreturn.FahrgestellNr = myreader("FahrgestellNr").ToString
                        ' Zulassung may be NULL, and converting DBNull with CType to DateTime
                        ' throws InvalidCastException. The guard skips the assignment, so the
                        ' field keeps its default Date value.
                        If Not IsDBNull(myreader("Zulassung")) Then
                            myreturn.Zulassung = CType(myreader("Zulassung"), DateTime)
                        End If
                        ' The column Kostenträger fills the field Fahrzeugart. This is a second
                        ' place where the names on the two sides differ.
                        myreturn.Fahrzeugart = myreader("Kostenträger").ToString
                        myreturn.MNr = myreader("MNr").ToString
                        myreturn.MBez = myreader("MBez").ToString
                        ' Kilometerstand, LauflEinheit and Fahrleistung, like Zeitvorgabe below,
                        ' are assigned from the reader's Object values as they are, with neither
                        ' ToString nor a DBNull guard.
                        myreturn.Kilometerstand = myreader("Kilometerstand")
                        myreturn.LauflEinheit = myreader("LauflEinheit")
                        myreturn.Fahrleistung = myreader("Fahrleistung")
                        myreturn.LauflFormat = myreader("LauflFormat").ToString
                        ' Datum, Erledigt, PersonalID and FahrerID are converted with CType
                        ' without a DBNull guard. A NULL in any of them throws
                        ' InvalidCastException, and the call then ends in the general handler with
                        ' MessageID -1 instead of 605.
                        myreturn.Datum = CType(myreader("Datum"), DateTime)
                        myreturn.Zeitvorgabe = myreader("Zeitvorgabe")
                        myreturn.Erledigt = CType(myreader("Erledigt"), Boolean)
                        ' ErledigtDatum is guarded like Zulassung, so a NULL completion date
                        ' leaves the field at its default.
                        If Not IsDBNull(myreader("ErledigtDatum")) Then
                            myreturn.ErledigtDatum = CType(myreader("ErledigtDatum"), Date)
                        End If
                        myreturn.PersonalID = CType(myreader("PersonalID"), Integer)
                        ' PersonalName and FahrerName are text and become "" when NULL, unlike the
                        ' two IDs cast next to them.
                        myreturn.PersonalName = myreader("PersonalName").ToString
                        myreturn.FahrerID = CType(myreader("FahrerID"), Integer)
                        myreturn.FahrerName = myreader("FahrerName").ToString
                        ' Priorität is assigned directly, while every failure path sets it to "".
                        ' Its field therefore holds a string.
                        myreturn.Priorität = myreader("Priorität")
                        ' Free fields 0 to 19 are text and follow the same ToString rule, so NULL
                        ' becomes "".
                        myreturn.Freifeld0 = myreader("Freifeld0").ToString
                        myreturn.Freifeld1 = myreader("Freifeld1").ToString
                        myreturn.Freifeld2 = myreader("Freifeld2").ToString
                        myreturn.Freifeld3 = myreader("Freifeld3").ToString
                        myreturn.Freifeld4 = myreader("Freifeld4").ToString
                        myreturn.Freifeld5 = myreader("Freifeld5").ToString
                        myreturn.Freifeld6 = myreader("Freifeld6").ToString
                        myreturn.Freifeld7 = myreader("Freifeld7").ToString
                        myreturn.Freifeld8 = myreader("Freifeld8").ToString
                        myreturn.Freifeld9 = myreader("Freifeld9").ToString
                        myreturn.Freifeld10 = myreader("Freifeld10").ToString
                        myreturn.Freifeld11 = myreader("Freifeld11").ToString
                        myreturn.Freifeld12 = myreader("Freifeld12").ToString
                        myreturn.Freifeld13 = myreader("Freifeld13").ToString
                        myreturn.Freifeld14 = myreader("Freifeld14").ToString
                        myreturn.Freifeld15 = myreader("Freifeld15").ToString
                        myreturn.Freifeld16 = myreader("Freifeld16").ToString
                        myreturn.Freifeld17 = myreader("Freifeld17").ToString
                        myreturn.Freifeld18 = myreader("Freifeld18").ToString
                        myreturn.Freifeld19 = myreader("Freifeld19").ToString
                        ' Free fields 20 to 24 are read as dates and 25 to 29 as booleans, each
                        ' only when the column is not NULL. A NULL leaves the field at the default
                        ' of its type.
                        If Not IsDBNull(myreader("Freifeld20")) Then myreturn.Freifeld20 = CType(myreader("Freifeld20"), Date)
                        If Not IsDBNull(myreader("Freifeld21")) Then myreturn.Freifeld21 = CType(myreader("Freifeld21"), Date)
                        If Not IsDBNull(myreader("Freifeld22")) Then myreturn.Freifeld22 = CType(myreader("Freifeld22"), Date)
                        If Not IsDBNull(myreader("Freifeld23")) Then myreturn.Freifeld23 = CType(myreader("Freifeld23"), Date)
                        If Not IsDBNull(myreader("Freifeld24")) Then myreturn.Freifeld24 = CType(myreader("Freifeld24"), Date)
                        If Not IsDBNull(myreader("Freifeld25")) Then myreturn.Freifeld25 = CType(myreader("Freifeld25"), Boolean)
                        If Not IsDBNull(myreader("Freifeld26")) Then myreturn.Freifeld26 = CType(myreader("Freifeld26"), Boolean)
                        If Not IsDBNull(myreader("Freifeld27")) Then myreturn.Freifeld27 = CType(myreader("Freifeld27"), Boolean)
                        If Not IsDBNull(myreader("Freifeld28")) Then myreturn.Freifeld28 = CType(myreader("Freifeld28"), Boolean)
                        If Not IsDBNull(myreader("Freifeld29")) Then myreturn.Freifeld29 = CType(myreader("Freifeld29"), Boolean)
                    Else
                        ' The ID matched no row in abfr_maliste, so IsSuccessful is False with
                        ' MessageID 606. ID 42 gives "No data set found for fault 42" through
                        ' Str's leading space.
                        myreturn.IsSuccessful = False
                        myreturn.Message = "No data set found for fault" & Str(ID)
                        myreturn.MessageID = 606
                        ' Only the string fields are blanked, so callers see "" instead of
                        ' Nothing. Numeric, date and boolean fields such as KFZNr, Zulassung or
                        ' Freifeld20 to Freifeld29 are not touched and keep their defaults.
                        myreturn.Kennzeichen = ""
                        myreturn.Hersteller = ""
                        myreturn.Modell = ""
                        myreturn.FahrgestellNr = ""
                        myreturn.Fahrzeugart = ""
                        myreturn.MNr = ""
                        myreturn.MBez = ""
                        myreturn.LauflFormat = ""
                        myreturn.PersonalName = ""
                        myreturn.FahrerName = ""
                        myreturn.Priorität = ""
                        myreturn.Freifeld0 = ""
                        myreturn.Freifeld1 = ""
                        myreturn.Freifeld2 = ""
                        myreturn.Freifeld3 = ""
                        myreturn.Freifeld4 = ""
                        myreturn.Freifeld5 = ""
                        myreturn.Freifeld6 = ""
                        myreturn.Freifeld7 = ""
                        myreturn.Freifeld8 = ""
                        myreturn.Freifeld9 = ""
                        myreturn.Freifeld10 = ""
                        myreturn.Freifeld11 = ""
                        myreturn.Freifeld12 = ""
                        myreturn.Freifeld13 = ""
                        myreturn.Freifeld14 = ""
                        myreturn.Freifeld15 = ""
                        myreturn.Freifeld16 = ""
                        myreturn.Freifeld17 = ""
                        myreturn.Freifeld18 = ""
                        myreturn.Freifeld19 = ""
                    End If
                Else
                    ' Validation failed. IsSuccessful, Message and MessageID are copied from
                    ' ValidateRight's response, so the caller sees its code rather than one from
                    ' this method, and the string fields are blanked as above.
                    myreturn.IsSuccessful = myValidate.IsSuccessful
                    myreturn.Message = myValidate.Message
                    myreturn.MessageID = myValidate.MessageID
                    myreturn.Kennzeichen = ""
                    myreturn.Hersteller = ""
                    myreturn.Modell = ""
                    myreturn.FahrgestellNr = ""
                    myreturn.Fahrzeugart = ""
                    myreturn.MNr = ""
                    myreturn.MBez = ""
                    myreturn.LauflFormat = ""
                    myreturn.PersonalName = ""
                    myreturn.FahrerName = ""
                    myreturn.Priorität = ""
                    myreturn.Freifeld0 = ""
                    myreturn.Freifeld1 = ""
                    myreturn.Freifeld2 = ""
                    myreturn.Freifeld3 = ""
                    myreturn.Freifeld4 = ""
                    myreturn.Freifeld5 = ""
                    myreturn.Freifeld6 = ""
                    myreturn.Freifeld7 = ""
                    myreturn.Freifeld8 = ""
                    myreturn.Freifeld9 = ""
                    myreturn.Freifeld10 = ""
                    myreturn.Freifeld11 = ""
                    myreturn.Freifeld12 = ""
                    myreturn.Freifeld13 = ""
                    myreturn.Freifeld14 = ""
                    myreturn.Freifeld15 = ""
                    myreturn.Freifeld16 = ""
                    myreturn.Freifeld17 = ""
                    myreturn.Freifeld18 = ""
                    myreturn.Freifeld19 = ""
                End If
                ' Every path that raises no exception reaches this single Return. Each Catch block
                ' below builds and returns its own response.
                Return myreturn

            Catch ex As SqlException
                ' SqlException is caught before System.Exception because Catch clauses are tried
                ' in order and the general one would also match it. This clause maps it to
                ' MessageID -2 with the exception's message.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -2
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            Catch ex As System.Exception
                ' Any other exception maps to MessageID -1 with its message text, including an
                ' InvalidCastException from one of the unguarded NULL casts above.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -1
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            End Try

        End Function

        ''' <summary>
        ''' Returns all details for a given fault
        ''' </summary>
        ''' <param name="ConnectionString">Database connection string</param>
        ''' <param name="ID">ID of the MangelKopf database record</param>
        ''' <param name="User">Windows user name of the user requesting the data</param>
        ''' <param name="Password">Password of the user requesting the data</param>
        ''' <param name="DeviceID">ID of the mobile device</param>
        ''' <returns>Structure General.General_Response with error message if not successful.
        ''' Otherwise <c>Fault_Response</c> structure.</returns>
        Public Shared Function GetDetails(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As Fault_Response

            ' Entry point with credentials. Unlike the instance method, it owns a Database of its
            ' own, built from ConnectionString, and checks password and device before the instance
            ' method checks the user right.
            Dim myreturn As Fault_Response
            ' The Database is constructed before the Try. An exception from its constructor
            ' therefore reaches the caller directly instead of coming back as MessageID -1, and
            ' the Finally below does not run for it.
            Dim mydb As New General.Database(ConnectionString)
            Dim myreg As New General.Registration(mydb)
            ' Registration and Faults both receive the same mydb. The permission check and the
            ' detail query share one Database object, and the single Dispose in Finally releases
            ' it for both.
            Dim myfaults As New Faults(mydb)
            Dim myValidate As General.General_Response

            Try

                ' ValidateWebservicePermission takes the password and DeviceID in addition to the
                ' user name and form name. Only when it succeeds is the instance method called.
                myValidate = myreg.ValidateWebservicePermission(User, Password, "frmMangel", DeviceID)
                If myValidate.IsSuccessful = True Then
                    ' The instance method's result is returned as it is, including its own 605,
                    ' 606, -1 or -2 codes, since that method catches its exceptions itself.
                    myreturn = myfaults.GetDetails(ID, User)
                Else
                    ' Permission refused. The validation's IsSuccessful, Message and MessageID are
                    ' passed on and the string fields blanked, the same shape the instance method
                    ' uses.
                    myreturn.IsSuccessful = myValidate.IsSuccessful
                    myreturn.Message = myValidate.Message
                    myreturn.MessageID = myValidate.MessageID
                    myreturn.Kennzeichen = ""
                    myreturn.Hersteller = ""
                    myreturn.Modell = ""
                    myreturn.FahrgestellNr = ""
                    myreturn.Fahrzeugart = ""
                    myreturn.MNr = ""
                    myreturn.MBez = ""
                    myreturn.LauflFormat = ""
                    myreturn.PersonalName = ""
                    myreturn.FahrerName = ""
                    myreturn.Priorität = ""
                    myreturn.Freifeld0 = ""
                    myreturn.Freifeld1 = ""
                    myreturn.Freifeld2 = ""
                    myreturn.Freifeld3 = ""
                    myreturn.Freifeld4 = ""
                    myreturn.Freifeld5 = ""
                    myreturn.Freifeld6 = ""
                    myreturn.Freifeld7 = ""
                    myreturn.Freifeld8 = ""
                    myreturn.Freifeld9 = ""
                    myreturn.Freifeld10 = ""
                    myreturn.Freifeld11 = ""
                    myreturn.Freifeld12 = ""
                    myreturn.Freifeld13 = ""
                    myreturn.Freifeld14 = ""
                    myreturn.Freifeld15 = ""
                    myreturn.Freifeld16 = ""
                    myreturn.Freifeld17 = ""
                    myreturn.Freifeld18 = ""
                    myreturn.Freifeld19 = ""
                End If
                ' Reached after either delegation or refusal. The Finally below still runs before
                ' control leaves the method.
                Return myreturn

            Catch ex As Exception
                ' There is only one handler here, so any exception in this method, SqlException
                ' included, maps to MessageID -1. The -2 code can only come from the instance
                ' method.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -1
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            Finally
                ' Finally runs after the Return value has been set, on success and on handled
                ' failure alike. The response the caller gets is therefore complete before the
                ' database is released.
                mydb.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Returns details for a given fault based on a departure control.
        ''' </summary>
        ''' <param name="KFZNr">Number of the vehicle</param>
        ''' <param name="AbfahrtskontrolleAufgabeID">ID of the departure control task</param>
        ''' <param name="User">Windows user name of the user requesting the data</param>
        ''' <returns>Structure General.General_Response with error message if not successful.
        ''' Otherwise <c>Fault_Response</c> structure.</returns>
        Public Function GetDetailsByDC(KFZNr As Integer, AbfahrtskontrolleAufgabeID As Integer, User As String) As WorkshopERP.Faults.Fault_Response

            Dim myreturn As Fault_Response
            Dim myreg As General.Registration = New General.Registration(mydb)
            Dim myValidate As General.General_Response
            Dim myreader As OleDbDataReader

            Try

                ' This is the same right as in GetDetails, checked here before the
                ' departure-control lookup. A refusal skips the query entirely.
                myValidate = myreg.ValidateRight(User, "frmMangel")
                If myValidate.IsSuccessful = True Then

                    ' The query keeps only positions of departure controls for this vehicle and
                    ' task whose linked fault is still open (Erledigt=0). It sorts by MangelID and
                    ' keeps the first row, so when several open faults match, the lowest MangelID
                    ' wins. Str adds a leading space: KFZNr 17 and task 3 give "KFZNr= 17 AND
                    ' AbfahrtskontrollePositionen.AbfahrtskontrolleAufgabeID= 3 ", which SQL
                    ' accepts.
                    Dim mySQL As String = "SELECT TOP (1) AbfahrtskontrolleKopf.KFZNr, AbfahrtskontrollePositionen.AbfahrtskontrolleID, AbfahrtskontrollePositionen.AbfahrtskontrolleAufgabeID, " _
                        & "AbfahrtskontrollePositionen.MangelID, MangelKopf.Erledigt " _
                        & "FROM AbfahrtskontrollePositionen " _
                        & "INNER JOIN AbfahrtskontrolleKopf ON AbfahrtskontrollePositionen.AbfahrtskontrolleID = AbfahrtskontrolleKopf.ID " _
                        & "INNER JOIN MangelKopf ON AbfahrtskontrollePositionen.MangelID = MangelKopf.ID " _
                        & "WHERE AbfahrtskontrolleKopf.KFZNr=" & Str(KFZNr) & " AND AbfahrtskontrollePositionen.AbfahrtskontrolleAufgabeID=" & Str(AbfahrtskontrolleAufgabeID) & " " _
                        & "AND MangelKopf.Erledigt=0 " _
                        & "ORDER BY AbfahrtskontrollePositionen.MangelID"
                    myreader = mydb.FillSqlDataReader(mySQL)

                    ' HasRows is checked before Read, so an empty result goes to the 606 branch
                    ' instead of reading a missing row.
                    If myreader.HasRows Then
                        ' The single row holds the MangelID of the selected open fault. It is
                        ' converted to Integer and handed to GetDetails, whose response, success
                        ' or failure, becomes this method's result unchanged.
                        myreader.Read()
                        ' GetDetails checks "frmMangel" a second time.
                        myreturn = GetDetails(CType(myreader("MangelID"), Integer), User)
                    Else
                        ' No open fault matches this vehicle and task, or there is no matching
                        ' position at all. Code 606 is the same one GetDetails uses for an unknown
                        ' fault ID, so only the Message text tells the two cases apart.
                        myreturn.IsSuccessful = False
                        myreturn.Message = "No data set found for departure control"
                        myreturn.MessageID = 606
                        myreturn.Kennzeichen = ""
                        myreturn.Hersteller = ""
                        myreturn.Modell = ""
                        myreturn.FahrgestellNr = ""
                        myreturn.Fahrzeugart = ""
                        myreturn.MNr = ""
                        myreturn.MBez = ""
                        myreturn.LauflFormat = ""
                        myreturn.PersonalName = ""
                        myreturn.FahrerName = ""
                        myreturn.Priorität = ""
                        myreturn.Freifeld0 = ""
                        myreturn.Freifeld1 = ""
                        myreturn.Freifeld2 = ""
                        myreturn.Freifeld3 = ""
                        myreturn.Freifeld4 = ""
                        myreturn.Freifeld5 = ""
                        myreturn.Freifeld6 = ""
                        myreturn.Freifeld7 = ""
                        myreturn.Freifeld8 = ""
                        myreturn.Freifeld9 = ""
                        myreturn.Freifeld10 = ""
                        myreturn.Freifeld11 = ""
                        myreturn.Freifeld12 = ""
                        myreturn.Freifeld13 = ""
                        myreturn.Freifeld14 = ""
                        myreturn.Freifeld15 = ""
                        myreturn.Freifeld16 = ""
                        myreturn.Freifeld17 = ""
                        myreturn.Freifeld18 = ""
                        myreturn.Freifeld19 = ""
                    End If
                Else
                    ' Right refused. The validation response is passed through and the string
                    ' fields are blanked.
                    myreturn.IsSuccessful = myValidate.IsSuccessful
                    myreturn.Message = myValidate.Message
                    myreturn.MessageID = myValidate.MessageID
                    myreturn.Kennzeichen = ""
                    myreturn.Hersteller = ""
                    myreturn.Modell = ""
                    myreturn.FahrgestellNr = ""
                    myreturn.Fahrzeugart = ""
                    myreturn.MNr = ""
                    myreturn.MBez = ""
                    myreturn.LauflFormat = ""
                    myreturn.PersonalName = ""
                    myreturn.FahrerName = ""
                    myreturn.Priorität = ""
                    myreturn.Freifeld0 = ""
                    myreturn.Freifeld1 = ""
                    myreturn.Freifeld2 = ""
                    myreturn.Freifeld3 = ""
                    myreturn.Freifeld4 = ""
                    myreturn.Freifeld5 = ""
                    myreturn.Freifeld6 = ""
                    myreturn.Freifeld7 = ""
                    myreturn.Freifeld8 = ""
                    myreturn.Freifeld9 = ""
                    myreturn.Freifeld10 = ""
                    myreturn.Freifeld11 = ""
                    myreturn.Freifeld12 = ""
                    myreturn.Freifeld13 = ""
                    myreturn.Freifeld14 = ""
                    myreturn.Freifeld15 = ""
                    myreturn.Freifeld16 = ""
                    myreturn.Freifeld17 = ""
                    myreturn.Freifeld18 = ""
                    myreturn.Freifeld19 = ""
                End If
                ' GetDetails catches its own exceptions. Failures there come back through this
                ' Return as a response, not through the handlers below.
                Return myreturn

            Catch ex As SqlException
                ' SQL errors from the departure-control query map to -2, as in GetDetails.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -2
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            Catch ex As System.Exception
                ' Any other exception raised in this method maps to -1.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -1
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            End Try

        End Function

        ''' <summary>
        ''' Returns details for a given fault based on a departure control
        ''' </summary>
        ''' <param name="ConnectionString">Database connection string</param>
        ''' <param name="KFZNr">Number of the vehicle</param>
        ''' <param name="AbfahrtskontrolleAufgabeID">ID of the departure control task</param>
        ''' <param name="User">Windows user name of the user requesting the data</param>
        ''' <param name="Password">Password of the user requesting the data</param>
        ''' <param name="DeviceID">ID of the mobile device</param>
        ''' <returns>Structure General.General_Response with error message if not successful.
        ''' Otherwise <c>Fault_Response</c> structure.</returns>
        Public Shared Function GetDetailsByDC(ConnectionString As String, KFZNr As Integer, AbfahrtskontrolleAufgabeID As Integer, User As String, Password As String, DeviceID As String) As Fault_Response

            ' This is a wrapper with credentials around the instance GetDetailsByDC, built like
            ' the Shared GetDetails: its own Database, a web-service permission check, delegation,
            ' and Dispose in Finally.
            Dim myreturn As Fault_Response
            ' Built outside the Try, so a constructor failure is thrown to the caller rather than
            ' returned.
            Dim mydb As New General.Database(ConnectionString)
            Dim myreg As New General.Registration(mydb)
            Dim myfaults As New Faults(mydb)
            Dim myValidate As General.General_Response

            Try

                ' Uses the same form name "frmMangel" as the detail lookup, checked together with
                ' password and DeviceID.
                myValidate = myreg.ValidateWebservicePermission(User, Password, "frmMangel", DeviceID)
                If myValidate.IsSuccessful = True Then
                    ' The result is returned unchanged, including a 606 for no open fault or any
                    ' code GetDetails produced.
                    myreturn = myfaults.GetDetailsByDC(KFZNr, AbfahrtskontrolleAufgabeID, User)
                Else
                    myreturn.IsSuccessful = myValidate.IsSuccessful
                    myreturn.Message = myValidate.Message
                    myreturn.MessageID = myValidate.MessageID
                    myreturn.Kennzeichen = ""
                    myreturn.Hersteller = ""
                    myreturn.Modell = ""
                    myreturn.FahrgestellNr = ""
                    myreturn.Fahrzeugart = ""
                    myreturn.MNr = ""
                    myreturn.MBez = ""
                    myreturn.LauflFormat = ""
                    myreturn.PersonalName = ""
                    myreturn.FahrerName = ""
                    myreturn.Priorität = ""
                    myreturn.Freifeld0 = ""
                    myreturn.Freifeld1 = ""
                    myreturn.Freifeld2 = ""
                    myreturn.Freifeld3 = ""
                    myreturn.Freifeld4 = ""
                    myreturn.Freifeld5 = ""
                    myreturn.Freifeld6 = ""
                    myreturn.Freifeld7 = ""
                    myreturn.Freifeld8 = ""
                    myreturn.Freifeld9 = ""
                    myreturn.Freifeld10 = ""
                    myreturn.Freifeld11 = ""
                    myreturn.Freifeld12 = ""
                    myreturn.Freifeld13 = ""
                    myreturn.Freifeld14 = ""
                    myreturn.Freifeld15 = ""
                    myreturn.Freifeld16 = ""
                    myreturn.Freifeld17 = ""
                    myreturn.Freifeld18 = ""
                    myreturn.Freifeld19 = ""
                End If
                ' As in GetDetails, Finally disposes mydb after this value has been set.
                Return myreturn

            Catch ex As Exception
                ' There is one handler only, so every exception here, SqlException included,
                ' becomes MessageID -1.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -1
                myreturn.Kennzeichen = ""
                myreturn.Hersteller = ""
                myreturn.Modell = ""
                myreturn.FahrgestellNr = ""
                myreturn.Fahrzeugart = ""
                myreturn.MNr = ""
                myreturn.MBez = ""
                myreturn.LauflFormat = ""
                myreturn.PersonalName = ""
                myreturn.FahrerName = ""
                myreturn.Priorität = ""
                myreturn.Freifeld0 = ""
                myreturn.Freifeld1 = ""
                myreturn.Freifeld2 = ""
                myreturn.Freifeld3 = ""
                myreturn.Freifeld4 = ""
                myreturn.Freifeld5 = ""
                myreturn.Freifeld6 = ""
                myreturn.Freifeld7 = ""
                myreturn.Freifeld8 = ""
                myreturn.Freifeld9 = ""
                myreturn.Freifeld10 = ""
                myreturn.Freifeld11 = ""
                myreturn.Freifeld12 = ""
                myreturn.Freifeld13 = ""
                myreturn.Freifeld14 = ""
                myreturn.Freifeld15 = ""
                myreturn.Freifeld16 = ""
                myreturn.Freifeld17 = ""
                myreturn.Freifeld18 = ""
                myreturn.Freifeld19 = ""
                Return myreturn
            Finally
                ' Disposes the Database that both myreg and myfaults used, after the response is
                ' ready.
                mydb.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Creates a link to a document in MangelDokumente
        ''' </summary>
        ''' <param name="MAID">ID of the fault (MangelKopf)</param>
        ''' <param name="Bezeichnung">Description of the document</param>
        ''' <param name="Dateiname">File name of the document</param>
        ''' <param name="PersonalID">ID of the person who created the fault</param>
        ''' <param name="Datum">Date of the fault</param>
        ''' <param name="Base64Stream">Data of the document</param>
        ''' <param name="User">Windows user name of the user who created the link</param>
        ''' <returns>Structure with result of operation</returns>
        Public Function CreateFaultDocument(MAID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As Date, Base64Stream As String, User As String) As General.Database.Insert_Response

            ' Insert_Response is used like Fault_Response, without New. On every failure path
            ' Identity is not assigned and keeps its default value, so only IsSuccessful tells
            ' whether Identity is meaningful.
            Dim myreturn As General.Database.Insert_Response
            ' myreg and myparam both use the instance's mydb, which this method neither opens nor
            ' disposes.
            Dim myreg As New General.Registration(mydb)
            Dim myparam As New General.Parameter(mydb)
            Dim myResult As General.General_Response
            Dim myParameterResponse As General.Parameter.Parameter_Response
            Dim mySQL As String
            Dim pfad As String
            Dim myfile As General.Files = New General.Files

            Try

                ' Creating a document needs the right for "frmMAErfassen". This is a different
                ' form name from the "frmMangel" right the read methods check.
                myResult = myreg.ValidateRight(User, "frmMAErfassen")
                If myResult.IsSuccessful = True Then
                    ' The Text of parameter 8001 is taken as the directory the document is written
                    ' to. If the parameter lookup fails, the Else branch near the end passes its
                    ' response through.
                    myParameterResponse = myparam.GetParameter(8001)
                    If myParameterResponse.IsSuccessful = True Then
                        Dim datenfeld As String
                        pfad = myParameterResponse.Text
                        ' A trailing backslash is added so the file name can be appended directly:
                        ' a Text of "D:\Docs" becomes "D:\Docs\". It also makes the prefix check
                        ' below compare whole folder names.
                        If pfad.EndsWith("\") = False Then pfad = pfad & "\"
                        ' Zielpfad muss im Dokumentenverzeichnis liegen
                        Dim basisPfad As String = Path.GetFullPath(pfad)
                        ' GetFullPath resolves "." and ".." segments. With pfad "D:\Docs\", the
                        ' file name "..\x.pdf" gives zielPfad "D:\x.pdf", while "sub\x.pdf" gives
                        ' "D:\Docs\sub\x.pdf".
                        Dim zielPfad As String = Path.GetFullPath(pfad & Dateiname)
                        ' The target must start with the base folder, compared case-insensitively,
                        ' and be longer than it. "D:\x.pdf" fails the prefix test, and an empty
                        ' Dateiname gives a target equal to the base and fails the length test.
                        ' Because basisPfad ends in "\", a name like "..\DocsOld\x.pdf" resolves
                        ' to "D:\DocsOld\x.pdf" and does not match the prefix "D:\Docs\".
                        If Not zielPfad.StartsWith(basisPfad, StringComparison.OrdinalIgnoreCase) OrElse zielPfad.Length = basisPfad.Length Then
                            ' The handler at the end catches this exception, so the caller gets
                            ' MessageID -1 with this message, and no file is written.
                            Throw New ArgumentException("Invalid file name: " & Dateiname)
                        End If
                        ' Neue Datei erstellen
                        myResult = myfile.WriteBase64StreamToFile(Base64Stream, pfad & Dateiname)
                        ' The file is written before the database row. If the write fails, no row
                        ' is inserted and its response is returned. If the later INSERT fails, the
                        ' file written here stays in the folder, since nothing in this method
                        ' removes it.
                        If myResult.IsSuccessful = True Then
                            ' Datum auswerten
                            If Datum = Nothing Then
                                ' Datum = Nothing compares against the default Date value, so an
                                ' unset date is stored as SQL NULL. Both branches end with ", '"
                                ' because datenfeld also opens the quoted value for the user name
                                ' that follows.
                                datenfeld = "NULL, '"
                            Else
                                ' The Date is written in the ISO 8601 form ("s"), as is Now
                                ' below, whatever the culture.
                                datenfeld = "'" & Datum.ToString("s") & "', '"
                            End If
                            ' Neuen MangelDokumente Eintrag erstellen
                            mySQL = "INSERT INTO MangelDokumente (MAID, Bezeichnung, Pfad, PersonalID, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) " _
                            & "VALUES ('" & MAID & "', '" & Replace(Bezeichnung, "'", "''") & "', '" & Replace(pfad & Dateiname, "'", "''") & "', '" & PersonalID & "', " & datenfeld & Replace(User, "'", "''") & "', '" & Now.ToString("s") & "')"
                            ' Text values have single quotes doubled before they go into the
                            ' literal, so the description "driver's note" becomes 'driver''s
                            ' note'. MAID and PersonalID are Integers but are placed inside quotes
                            ' as well. The stored Pfad is pfad & Dateiname as given, not the
                            ' normalized zielPfad.
                            myResult = mydb.ExecuteSQL(mySQL)
                            ' Letzte ID holen
                            Dim myreader As OleDbDataReader
                            ' @@IDENTITY returns the last identity value created on the current
                            ' connection in any scope. It is the new MangelDokumente ID only if it
                            ' runs on the same connection as the INSERT and no trigger has
                            ' inserted into another identity table in between. Identity is set
                            ' from this query only when the INSERT succeeded.
                            myreader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                            ' Read is called whether the INSERT succeeded or not, so this query
                            ' runs in both cases. Its value is only used on success.
                            myreader.Read()
                            If myResult.IsSuccessful = True Then myreturn.Identity = myreader("ID")
                            myreader.Close()
                            ' On success the response carries MessageID 600 and the new Identity.
                            ' Otherwise the ExecuteSQL result's message and code are passed on.
                            If myResult.IsSuccessful = True Then
                                myreturn.IsSuccessful = True
                                myreturn.Message = "Fault successfully created"
                                myreturn.MessageID = 600
                            Else
                                myreturn.IsSuccessful = myResult.IsSuccessful
                                myreturn.Message = myResult.Message
                                myreturn.MessageID = myResult.MessageID
                            End If
                        Else
                            ' The file could not be written. The Files response is passed through
                            ' and no database row is created.
                            myreturn.IsSuccessful = myResult.IsSuccessful
                            myreturn.Message = myResult.Message
                            myreturn.MessageID = myResult.MessageID
                        End If
                    Else
                        ' Parameter 8001 could not be read, so nothing is written to disk or to
                        ' the database.
                        myreturn.IsSuccessful = myParameterResponse.IsSuccessful
                        myreturn.Message = myParameterResponse.Message
                        myreturn.MessageID = myParameterResponse.MessageID
                    End If
                Else
                    ' The right for "frmMAErfassen" was refused, so nothing is written.
                    myreturn.IsSuccessful = myResult.IsSuccessful
                    myreturn.Message = myResult.Message
                    myreturn.MessageID = myResult.MessageID
                End If
            Catch ex As System.Exception
                ' Any exception maps to MessageID -1, including the invalid file name above or a
                ' failure in the @@IDENTITY read. Unlike the read methods, this method has no
                ' separate SqlException code.
                myreturn.IsSuccessful = False
                myreturn.Message = ex.Message
                myreturn.MessageID = -1
            End Try

            ' All branches and the handler fall through to this one Return instead of returning
            ' inside the Try.
            Return myreturn

        End Function


    End Class

End Class
