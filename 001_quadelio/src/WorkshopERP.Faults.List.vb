' Exposes the workshop system's fault list and fault deletion as web-service entry points on the
' nested Faults class. Each shared entry point opens its own Database from a connection string and
' checks the caller's web-service permission with user, password, device ID and "frmMangel". Only
' then does it hand the work to an instance method of Faults built on that same connection, and
' its Finally disposes the connection. The instance GetList checks a second, list-specific right
' and builds a SELECT on abfr_maliste with optional done/open and vehicle filters and a fixed set
' of sort orders. It maps each row into a Fault_Response. Errors come back as data: a
' General_Response for delete, and for lists a status row in element 0 carrying IsSuccessful,
' Message and MessageID.
Option Strict Off
Imports System.Data
Imports System.Math
Imports Microsoft.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text.Json
Imports quadelio.General

Partial Public Class WorkshopERP
    Partial Public Class Faults

        ''' <summary>
        ''' Returns the instance DeleteFault's response unchanged when permission is granted;
        ''' otherwise the function's own return variable is filled field by field, with the
        ''' validator's code on denial and -1 for any exception raised inside the Try.
        ''' </summary>
        Public Shared Function DeleteFault(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General_Response

            ' This method's own connection, which the Finally below disposes.
            Dim mydb As New Database(ConnectionString)
            ' These objects are built before the Try, so an exception from their constructors
            ' reaches the caller instead of becoming a -1 response.
            Dim mReg As New Registration(mydb)
            Dim mValidate As General_Response
            ' myFaults works over the same mydb, so its DeleteFault runs on the connection this
            ' method disposes.
            Dim myFaults As New Faults(mydb)


            ' GetList below runs the same web-service check with the same "frmMangel" argument, so
            ' both entry points accept or refuse a caller alike.
            Try

                ' Validate Webservice Permission
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMangel", DeviceID)

                ' Permission granted
                If mValidate.IsSuccessful = True Then

                    ' Return inside the Try still runs the Finally, but only after
                    ' myFaults.DeleteFault has finished, so the connection is released after the
                    ' delete completes.
                    Return myFaults.DeleteFault(ID, User)

                Else
                    ' Permission denied
                    DeleteFault.IsSuccessful = mValidate.IsSuccessful
                    ' Denial passes the validator's Message and MessageID through unchanged, so
                    ' callers see the permission layer's own code rather than one from this
                    ' method.
                    DeleteFault.Message = mValidate.Message
                    DeleteFault.MessageID = mValidate.MessageID

                End If


            Catch ex As Exception
                DeleteFault.IsSuccessful = False
                DeleteFault.Message = ex.Message
                ' -1 marks a general failure here, the same code the GetList methods use; only the
                ' instance GetList's SqlException path produces -2.
                DeleteFault.MessageID = -1
            Finally
                ' Runs on every path through the Try, including the early Return, so each call
                ' releases the connection it opened.
                mydb.Dispose()
            End Try


        End Function

        ''' <summary>
        ''' Builds the fault query, checks the user's list right and returns an array whose element
        ''' 0 is always a status row. On success, data rows follow from index 1. It reads through
        ''' this instance's mydb field, not a local connection.
        ''' </summary>
        Public Function GetList(SortByField As String, User As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0) As Fault_Response()
            ' Uses the instance's mydb, so the right check and the query share one connection,
            ' which this method leaves open for whoever owns the instance to dispose.
            Dim myReg As New Registration(mydb)
            Dim myValidate As General_Response
            Dim mySQL As String
            Dim dt As DataTable
            Dim row As Integer
            ' Every path, both Catch blocks included, ReDims this array and fills element 0, so
            ' the caller always receives at least one element.
            Dim myList() As Fault_Response


            Try
                ' SELECT * means the row mapping below depends on the column names of
                ' abfr_maliste; a missing column throws in the loop and turns the result into a
                ' single -1 row.
                mySQL = "SELECT * FROM abfr_maliste"
                ' ListClosed is tested first, so it wins even when ListOpen is also True; with
                ' both False no done/open filter is added and the "frmMAListeAlle" right is
                ' checked instead.
                If ListClosed = True Then
                    mySQL = mySQL & " WHERE Erledigt='True'"
                    If KFZNr > 0 Then
                        ' KFZNr is an Integer, so CStr yields only digits; values of 0 or less add
                        ' no vehicle filter. Example: ListClosed=True, KFZNr=42 gives SELECT *
                        ' FROM abfr_maliste WHERE Erledigt='True' AND KFZNr=42.
                        mySQL = mySQL & " AND KFZNr=" & CStr(KFZNr)
                    End If
                    ' The right checked depends on which list is requested, so a user may be
                    ' allowed to see one kind of list but refused another.
                    myValidate = myReg.ValidateRight(User, "frmMAListeErledigt")
                Else
                    If ListOpen = True Then
                        mySQL = mySQL & " WHERE Erledigt='False'"
                        If KFZNr > 0 Then
                            mySQL = mySQL & " AND KFZNr=" & CStr(KFZNr)
                        End If
                        myValidate = myReg.ValidateRight(User, "frmMAListeOffen")
                    Else
                        If KFZNr > 0 Then
                            ' Without a done/open filter, the vehicle condition has to open the
                            ' WHERE clause itself instead of joining with AND.
                            mySQL = mySQL & " WHERE KFZNr=" & CStr(KFZNr)
                        End If
                        myValidate = myReg.ValidateRight(User, "frmMAListeAlle")
                    End If
                End If


                ' SortByField is used for the SORT command in the SQL syntax
                ' Only sort if the parameters have been specified
                ' Otherwise there will be an error with the SQL string
                Select Case SortByField
                    ' Only these exact strings choose a column, and SortByField itself is never
                    ' inserted into the SQL, so the caller's text never reaches the ORDER BY.
                    Case "ID"
                        ' Each column sort adds Datum as the second key, so rows with equal values
                        ' in the chosen column come out in ascending date order.
                        mySQL = mySQL & " ORDER BY ID, Datum"
                    Case "Fahrleistung"
                        mySQL = mySQL & " ORDER BY Fahrleistung, Datum"
                    Case "MNr"
                        mySQL = mySQL & " ORDER BY MNr, Datum"
                    Case "KFZNr"
                        mySQL = mySQL & " ORDER BY KFZNr, Datum"
                    Case "Kennzeichen"
                        mySQL = mySQL & " ORDER BY Kennzeichen, Datum"
                    Case "PersonalName"
                        mySQL = mySQL & " ORDER BY PersonalName, Datum"
                    Case "FahrerName"
                        mySQL = mySQL & " ORDER BY FahrerName, Datum"
                    Case "Datum"
                        ' Sorting by Datum uses ID as the tiebreaker instead, since Datum cannot
                        ' break its own ties.
                        mySQL = mySQL & " ORDER BY Datum, ID"
                    Case "Erledigt"
                        mySQL = mySQL & " ORDER BY Erledigt, Datum"
                    Case "ErledigtDatum"
                        mySQL = mySQL & " ORDER BY ErledigtDatum, Datum"
                    Case "Priorität"
                        mySQL = mySQL & " ORDER BY Priorität, Datum"
                    ' The following is triggered when a column header is clicked
                    ' which does not have a database field linked to it
                    Case Else
                        ' Unknown, empty or Nothing values all land here and get the same order as
                        ' "Datum", so an ORDER BY is always appended.
                        mySQL = mySQL & " ORDER BY Datum, ID"
                End Select

                ' Device has a general permission to access this method
                If myValidate.IsSuccessful = True Then

                    ' The SQL string is built whether or not the right check succeeds, but it only
                    ' runs on success; on denial it is discarded.
                    dt = mydb.FillDataTable(mySQL)

                    ' At least one record found
                    If dt.Rows.Count > 0 Then
                        ' ReDim takes the upper bound, so Count rows give Count+1 elements: slot 0
                        ' for status and slots 1..Count for data. Example: 3 rows yield indices 0
                        ' to 3.
                        ReDim myList(dt.Rows.Count)

                        ' First result line always contains the list status
                        myList(0).IsSuccessful = True
                        ' Str puts a leading space before a non-negative number, so 3 rows produce
                        ' "List successful - Rows: 3"; 603 means rows were found, and 604 below
                        ' means none.
                        myList(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
                        myList(0).MessageID = 603
                        ' Status rows blank only the text fields through Freifeld19; numbers,
                        ' dates and Freifeld20 to Freifeld29 keep their default values.
                        myList(0).Kennzeichen = ""
                        myList(0).Hersteller = ""
                        myList(0).Modell = ""
                        myList(0).FahrgestellNr = ""
                        myList(0).Fahrzeugart = ""
                        myList(0).MNr = ""
                        myList(0).MBez = ""
                        myList(0).LauflFormat = ""
                        myList(0).PersonalName = ""
                        myList(0).FahrerName = ""
                        myList(0).Priorität = ""
                        myList(0).Freifeld0 = ""
                        myList(0).Freifeld1 = ""
                        myList(0).Freifeld2 = ""
                        myList(0).Freifeld3 = ""
                        myList(0).Freifeld4 = ""
                        myList(0).Freifeld5 = ""
                        myList(0).Freifeld6 = ""
                        myList(0).Freifeld7 = ""
                        myList(0).Freifeld8 = ""
                        myList(0).Freifeld9 = ""
                        myList(0).Freifeld10 = ""
                        myList(0).Freifeld11 = ""
                        myList(0).Freifeld12 = ""
                        myList(0).Freifeld13 = ""
                        myList(0).Freifeld14 = ""
                        myList(0).Freifeld15 = ""
                        myList(0).Freifeld16 = ""
                        myList(0).Freifeld17 = ""
                        myList(0).Freifeld18 = ""
                        myList(0).Freifeld19 = ""

                        ' row runs 1..Count over the output while dt.Rows is zero-based, hence row
                        ' - 1 on every read; Index repeats the output position.
                        For row = 1 To dt.Rows.Count
                            myList(row).IsSuccessful = True
                            myList(row).Message = "List successful - Row:" & Str(row)
                            myList(row).MessageID = 603
                            myList(row).Index = row
                            ' CInt, CDate and CBool throw on DBNull, so a null in ID, KFZNr,
                            ' Kilometerstand, LauflEinheit, Fahrleistung, Datum, Zeitvorgabe,
                            ' Erledigt, PersonalID or FahrerID aborts the whole list into one -1
                            ' status row from the general Catch.
                            myList(row).MangelID = CInt(dt.Rows(row - 1)("ID"))
                            myList(row).KFZNr = CInt(dt.Rows(row - 1)("KFZNr"))
                            ' ToString turns DBNull into an empty string, so these text columns
                            ' tolerate nulls.
                            myList(row).Kennzeichen = dt.Rows(row - 1)("Kennzeichen").ToString
                            myList(row).Hersteller = dt.Rows(row - 1)("Hersteller").ToString
                            ' Modell is read from the Typ column and Fahrzeugart, below, from
                            ' Kostenträger; these response fields do not share their column's
                            ' name.
                            myList(row).Modell = dt.Rows(row - 1)("Typ").ToString
                            myList(row).FahrgestellNr = dt.Rows(row - 1)("FahrgestellNr").ToString
                            ' Nullable dates are assigned only when present, leaving the field at
                            ' its default when the column is null.
                            If IsDBNull(dt.Rows(row - 1)("Zulassung")) = False Then
                                myList(row).Zulassung = CDate(dt.Rows(row - 1)("Zulassung"))
                            End If
                            myList(row).Fahrzeugart = dt.Rows(row - 1)("Kostenträger").ToString
                            myList(row).MNr = dt.Rows(row - 1)("MNr").ToString
                            myList(row).MBez = dt.Rows(row - 1)("MBez").ToString
                            myList(row).Kilometerstand = CInt(dt.Rows(row - 1)("Kilometerstand"))
                            myList(row).LauflEinheit = CInt(dt.Rows(row - 1)("LauflEinheit"))
                            myList(row).Fahrleistung = CInt(dt.Rows(row - 1)("Fahrleistung"))
                            myList(row).LauflFormat = dt.Rows(row - 1)("LauflFormat").ToString
                            myList(row).Datum = CDate(dt.Rows(row - 1)("Datum"))
                            myList(row).Zeitvorgabe = CInt(dt.Rows(row - 1)("Zeitvorgabe"))
                            myList(row).Erledigt = CBool(dt.Rows(row - 1)("Erledigt"))
                            If IsDBNull(dt.Rows(row - 1)("ErledigtDatum")) = False Then
                                myList(row).ErledigtDatum = CDate(dt.Rows(row - 1)("ErledigtDatum"))
                            End If
                            myList(row).PersonalID = CInt(dt.Rows(row - 1)("PersonalID"))
                            myList(row).PersonalName = dt.Rows(row - 1)("PersonalName").ToString
                            myList(row).FahrerID = CInt(dt.Rows(row - 1)("FahrerID"))
                            myList(row).FahrerName = dt.Rows(row - 1)("FahrerName").ToString
                            ' CStr, unlike the ToString calls around it, throws on DBNull, so a
                            ' null Priorität fails the whole list.
                            myList(row).Priorität = CStr(dt.Rows(row - 1)("Priorität"))
                            myList(row).Freifeld0 = dt.Rows(row - 1)("Freifeld0").ToString
                            myList(row).Freifeld1 = dt.Rows(row - 1)("Freifeld1").ToString
                            myList(row).Freifeld2 = dt.Rows(row - 1)("Freifeld2").ToString
                            myList(row).Freifeld3 = dt.Rows(row - 1)("Freifeld3").ToString
                            myList(row).Freifeld4 = dt.Rows(row - 1)("Freifeld4").ToString
                            myList(row).Freifeld5 = dt.Rows(row - 1)("Freifeld5").ToString
                            myList(row).Freifeld6 = dt.Rows(row - 1)("Freifeld6").ToString
                            myList(row).Freifeld7 = dt.Rows(row - 1)("Freifeld7").ToString
                            myList(row).Freifeld8 = dt.Rows(row - 1)("Freifeld8").ToString
                            myList(row).Freifeld9 = dt.Rows(row - 1)("Freifeld9").ToString
                            myList(row).Freifeld10 = dt.Rows(row - 1)("Freifeld10").ToString
                            myList(row).Freifeld11 = dt.Rows(row - 1)("Freifeld11").ToString
                            myList(row).Freifeld12 = dt.Rows(row - 1)("Freifeld12").ToString
                            myList(row).Freifeld13 = dt.Rows(row - 1)("Freifeld13").ToString
                            myList(row).Freifeld14 = dt.Rows(row - 1)("Freifeld14").ToString
                            myList(row).Freifeld15 = dt.Rows(row - 1)("Freifeld15").ToString
                            myList(row).Freifeld16 = dt.Rows(row - 1)("Freifeld16").ToString
                            myList(row).Freifeld17 = dt.Rows(row - 1)("Freifeld17").ToString
                            myList(row).Freifeld18 = dt.Rows(row - 1)("Freifeld18").ToString
                            myList(row).Freifeld19 = dt.Rows(row - 1)("Freifeld19").ToString
                            ' Freifeld20 to Freifeld29 are copied as raw values with no ToString,
                            ' relying on Option Strict Off to convert them to the field types;
                            ' null columns leave the field unset.
                            If IsDBNull(dt.Rows(row - 1)("Freifeld20")) = False Then
                                myList(row).Freifeld20 = dt.Rows(row - 1)("Freifeld20")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld21")) = False Then
                                myList(row).Freifeld21 = dt.Rows(row - 1)("Freifeld21")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld22")) = False Then
                                myList(row).Freifeld22 = dt.Rows(row - 1)("Freifeld22")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld23")) = False Then
                                myList(row).Freifeld23 = dt.Rows(row - 1)("Freifeld23")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld24")) = False Then
                                myList(row).Freifeld24 = dt.Rows(row - 1)("Freifeld24")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld25")) = False Then
                                myList(row).Freifeld25 = dt.Rows(row - 1)("Freifeld25")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld26")) = False Then
                                myList(row).Freifeld26 = dt.Rows(row - 1)("Freifeld26")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld27")) = False Then
                                myList(row).Freifeld27 = dt.Rows(row - 1)("Freifeld27")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld28")) = False Then
                                myList(row).Freifeld28 = dt.Rows(row - 1)("Freifeld28")
                            End If
                            If IsDBNull(dt.Rows(row - 1)("Freifeld29")) = False Then
                                myList(row).Freifeld29 = dt.Rows(row - 1)("Freifeld29")
                            End If
                        Next
                    Else
                        ' No records found
                        ReDim myList(0)
                        ' An empty result still counts as success: IsSuccessful stays True and
                        ' MessageID 604 tells the caller there are no data rows.
                        myList(0).IsSuccessful = True
                        myList(0).Message = "List successful - No records"
                        myList(0).MessageID = 604
                        myList(0).Kennzeichen = ""
                        myList(0).Hersteller = ""
                        myList(0).Modell = ""
                        myList(0).FahrgestellNr = ""
                        myList(0).Fahrzeugart = ""
                        myList(0).MNr = ""
                        myList(0).MBez = ""
                        myList(0).LauflFormat = ""
                        myList(0).PersonalName = ""
                        myList(0).FahrerName = ""
                        myList(0).Priorität = ""
                        myList(0).Freifeld0 = ""
                        myList(0).Freifeld1 = ""
                        myList(0).Freifeld2 = ""
                        myList(0).Freifeld3 = ""
                        myList(0).Freifeld4 = ""
                        myList(0).Freifeld5 = ""
                        myList(0).Freifeld6 = ""
                        myList(0).Freifeld7 = ""
                        myList(0).Freifeld8 = ""
                        myList(0).Freifeld9 = ""
                        myList(0).Freifeld10 = ""
                        myList(0).Freifeld11 = ""
                        myList(0).Freifeld12 = ""
                        myList(0).Freifeld13 = ""
                        myList(0).Freifeld14 = ""
                        myList(0).Freifeld15 = ""
                        myList(0).Freifeld16 = ""
                        myList(0).Freifeld17 = ""
                        myList(0).Freifeld18 = ""
                        myList(0).Freifeld19 = ""
                    End If

                Else
                    ' Device has no permission to list the results
                    ReDim myList(0)
                    ' IsSuccessful, Message and MessageID are copied from ValidateRight, so the
                    ' caller sees the list right's refusal rather than a code from this method.
                    myList(0).IsSuccessful = myValidate.IsSuccessful
                    myList(0).Message = myValidate.Message
                    myList(0).MessageID = myValidate.MessageID
                    myList(0).Kennzeichen = ""
                    myList(0).Hersteller = ""
                    myList(0).Modell = ""
                    myList(0).FahrgestellNr = ""
                    myList(0).Fahrzeugart = ""
                    myList(0).MNr = ""
                    myList(0).MBez = ""
                    myList(0).LauflFormat = ""
                    myList(0).PersonalName = ""
                    myList(0).FahrerName = ""
                    myList(0).Priorität = ""
                    myList(0).Freifeld0 = ""
                    myList(0).Freifeld1 = ""
                    myList(0).Freifeld2 = ""
                    myList(0).Freifeld3 = ""
                    myList(0).Freifeld4 = ""
                    myList(0).Freifeld5 = ""
                    myList(0).Freifeld6 = ""
                    myList(0).Freifeld7 = ""
                    myList(0).Freifeld8 = ""
                    myList(0).Freifeld9 = ""
                    myList(0).Freifeld10 = ""
                    myList(0).Freifeld11 = ""
                    myList(0).Freifeld12 = ""
                    myList(0).Freifeld13 = ""
                    myList(0).Freifeld14 = ""
                    myList(0).Freifeld15 = ""
                    myList(0).Freifeld16 = ""
                    myList(0).Freifeld17 = ""
                    myList(0).Freifeld18 = ""
                    myList(0).Freifeld19 = ""
                End If

                ' GetList is assigned rather than returned, so this value reaches the caller
                ' unless an exception lands in a Catch, which overwrites it.
                GetList = myList

            Catch ex As SqlException
                ' SqlException is caught before the general Exception so that database errors get
                ' MessageID -2; with the Catch blocks in the other order every error would come
                ' back as -1.
                ReDim myList(0)
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -2
                myList(0).Kennzeichen = ""
                myList(0).Hersteller = ""
                myList(0).Modell = ""
                myList(0).FahrgestellNr = ""
                myList(0).Fahrzeugart = ""
                myList(0).MNr = ""
                myList(0).MBez = ""
                myList(0).LauflFormat = ""
                myList(0).PersonalName = ""
                myList(0).FahrerName = ""
                myList(0).Priorität = ""
                myList(0).Freifeld0 = ""
                myList(0).Freifeld1 = ""
                myList(0).Freifeld2 = ""
                myList(0).Freifeld3 = ""
                myList(0).Freifeld4 = ""
                myList(0).Freifeld5 = ""
                myList(0).Freifeld6 = ""
                myList(0).Freifeld7 = ""
                myList(0).Freifeld8 = ""
                myList(0).Freifeld9 = ""
                myList(0).Freifeld10 = ""
                myList(0).Freifeld11 = ""
                myList(0).Freifeld12 = ""
                myList(0).Freifeld13 = ""
                myList(0).Freifeld14 = ""
                myList(0).Freifeld15 = ""
                myList(0).Freifeld16 = ""
                myList(0).Freifeld17 = ""
                myList(0).Freifeld18 = ""
                myList(0).Freifeld19 = ""
                GetList = myList
            Catch ex As Exception
                ' Everything else, including DBNull conversions and missing columns in the row
                ' loop, ends here with MessageID -1, dropping any rows already mapped.
                ReDim myList(0)
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -1
                myList(0).Kennzeichen = ""
                myList(0).Hersteller = ""
                myList(0).Modell = ""
                myList(0).FahrgestellNr = ""
                myList(0).Fahrzeugart = ""
                myList(0).MNr = ""
                myList(0).MBez = ""
                myList(0).LauflFormat = ""
                myList(0).PersonalName = ""
                myList(0).FahrerName = ""
                myList(0).Priorität = ""
                myList(0).Freifeld0 = ""
                myList(0).Freifeld1 = ""
                myList(0).Freifeld2 = ""
                myList(0).Freifeld3 = ""
                myList(0).Freifeld4 = ""
                myList(0).Freifeld5 = ""
                myList(0).Freifeld6 = ""
                myList(0).Freifeld7 = ""
                myList(0).Freifeld8 = ""
                myList(0).Freifeld9 = ""
                myList(0).Freifeld10 = ""
                myList(0).Freifeld11 = ""
                myList(0).Freifeld12 = ""
                myList(0).Freifeld13 = ""
                myList(0).Freifeld14 = ""
                myList(0).Freifeld15 = ""
                myList(0).Freifeld16 = ""
                myList(0).Freifeld17 = ""
                myList(0).Freifeld18 = ""
                myList(0).Freifeld19 = ""
                GetList = myList
            End Try

        End Function

        ''' <summary>
        ''' Validates the caller, delegates to the instance GetList over a connection it opens
        ''' itself, and disposes that connection; element 0 of the result carries either the
        ''' instance method's outcome or the web-service permission failure.
        ''' </summary>
        Public Shared Function GetList(ConnectionString As String, SortByField As String, User As String, Password As String, DeviceID As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0) As Fault_Response()
            ' This method's own connection.
            Dim mydb As New Database(ConnectionString)
            ' Built before the Try, so a failing Database or Registration constructor reaches the
            ' caller instead of producing a -1 row.
            Dim mReg As New Registration(mydb)
            Dim mValidate As General_Response
            ' myFaults shares mydb, so the instance GetList reads through the connection the
            ' Finally disposes.
            Dim myFaults As New Faults(mydb)
            Dim myList() As Fault_Response


            Try

                ' Passing this check is not enough on its own: the instance GetList then checks a
                ' separate per-user right for the kind of list requested.
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMangel", DeviceID)

                If mValidate.IsSuccessful = True Then
                    ' The instance method catches its own exceptions and returns them as a status
                    ' row, including the -2 code for SQL errors.
                    myList = myFaults.GetList(SortByField, User, ListOpen, ListClosed, KFZNr)
                Else
                    ' Denial builds the same single status row shape as the instance method's
                    ' denial path, so callers can treat refusals from either check alike.
                    ReDim myList(0)
                    myList(0).IsSuccessful = mValidate.IsSuccessful
                    myList(0).Message = mValidate.Message
                    myList(0).MessageID = mValidate.MessageID
                    myList(0).Kennzeichen = ""
                    myList(0).Hersteller = ""
                    myList(0).Modell = ""
                    myList(0).FahrgestellNr = ""
                    myList(0).Fahrzeugart = ""
                    myList(0).MNr = ""
                    myList(0).MBez = ""
                    myList(0).LauflFormat = ""
                    myList(0).PersonalName = ""
                    myList(0).FahrerName = ""
                    myList(0).Priorität = ""
                    myList(0).Freifeld0 = ""
                    myList(0).Freifeld1 = ""
                    myList(0).Freifeld2 = ""
                    myList(0).Freifeld3 = ""
                    myList(0).Freifeld4 = ""
                    myList(0).Freifeld5 = ""
                    myList(0).Freifeld6 = ""
                    myList(0).Freifeld7 = ""
                    myList(0).Freifeld8 = ""
                    myList(0).Freifeld9 = ""
                    myList(0).Freifeld10 = ""
                    myList(0).Freifeld11 = ""
                    myList(0).Freifeld12 = ""
                    myList(0).Freifeld13 = ""
                    myList(0).Freifeld14 = ""
                    myList(0).Freifeld15 = ""
                    myList(0).Freifeld16 = ""
                    myList(0).Freifeld17 = ""
                    myList(0).Freifeld18 = ""
                    myList(0).Freifeld19 = ""
                End If

                GetList = myList

            Catch ex As Exception
                ' Reached when the web-service check or something else outside the instance
                ' GetList throws; this Catch always reports -1 and never -2.
                ReDim myList(0)
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -1
                myList(0).Kennzeichen = ""
                myList(0).Hersteller = ""
                myList(0).Modell = ""
                myList(0).FahrgestellNr = ""
                myList(0).Fahrzeugart = ""
                myList(0).MNr = ""
                myList(0).MBez = ""
                myList(0).LauflFormat = ""
                myList(0).PersonalName = ""
                myList(0).FahrerName = ""
                myList(0).Priorität = ""
                myList(0).Freifeld0 = ""
                myList(0).Freifeld1 = ""
                myList(0).Freifeld2 = ""
                myList(0).Freifeld3 = ""
                myList(0).Freifeld4 = ""
                myList(0).Freifeld5 = ""
                myList(0).Freifeld6 = ""
                myList(0).Freifeld7 = ""
                myList(0).Freifeld8 = ""
                myList(0).Freifeld9 = ""
                myList(0).Freifeld10 = ""
                myList(0).Freifeld11 = ""
                myList(0).Freifeld12 = ""
                myList(0).Freifeld13 = ""
                myList(0).Freifeld14 = ""
                myList(0).Freifeld15 = ""
                myList(0).Freifeld16 = ""
                myList(0).Freifeld17 = ""
                myList(0).Freifeld18 = ""
                myList(0).Freifeld19 = ""
                GetList = myList
            Finally
                ' Runs after GetList has been assigned, so the returned array is fully built
                ' before the connection is released.
                mydb.Dispose()
            End Try


        End Function

    End Class


End Class
