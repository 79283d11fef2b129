' Reads supplier master data from the Lieferanten table and hands it back as status-carrying
' structures, either one record or a list of all suppliers. The shared overloads build a
' General.Database from a connection string and check web service permission with user, password
' and device. They then delegate to the instance overloads on that same database and dispose it in
' Finally. The instance overloads check the user's right under the key frmLieferanten before
' querying. Failures inside the Try blocks come back as IsSuccessful, Message and MessageID rather
' than as exceptions. Lists carry a status entry at index 0 and data rows at 1 to N.
Imports Microsoft.Data.SqlClient

''' <summary>
''' Serves only as a container; all supplier logic sits in the nested MasterData class.
''' </summary>
Public Class Supplier

#Region "Master Data"
    ''' <summary>
    ''' Instance members work on the database passed to the constructor and never dispose it. Shared
    ''' members create their own database, pass it to a temporary instance, and dispose it
    ''' themselves.
    ''' </summary>
    Public Class MasterData
        ''' <summary>
        ''' Each instance keeps the database it was given.
        ''' </summary>
        Private mydb As General.Database

        ''' <summary>
        ''' One structure carries three kinds of result: a single record, the status entry of a
        ''' list, and an error. IsSuccessful, Message and MessageID hold the status; the remaining
        ''' fields hold row data, or blanks when there is no row.
        ''' </summary>
        Public Structure MasterData_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer

            ''' <summary>
            ''' Set only for data rows of GetList, numbered from 1. It stays 0 in single records,
            ''' status entries and errors.
            ''' </summary>
            Public Index As Integer
            ''' <summary>
            ''' Filled from the column by implicit conversion, so it is 0 whenever no row was read.
            ''' </summary>
            Public LieferantenNr As Integer
            Public KreditorNr As String
            Public Lieferantenname As String
            Public Kontaktperson As String
            Public Adresse As String
            Public Postleitzahl As String
            Public Ort As String
            Public Land As String
            Public Telefonnummer As String
            Public Faxnummer As String
            Public EmailAdresse As String
            Public Zahlungsfristen As String
            Public VSt As String
        End Structure

        ''' <summary>
        ''' Stores db, so all methods of this instance use it.
        ''' </summary>
        Public Sub New(ByVal db As General.Database)
            ' Only the reference is stored; no connection is opened or checked here.
            Try
                mydb = db
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' reads a data set for a supplier of the database
        ''' </summary>
        ''' <param name="LieferantenNr">ID of supplier</param>
        ''' <param name="User">Name of user</param>
        ''' <returns>Data set</returns>
        ''' <remarks>Additionally the rights of the user are validated</remarks>
        Public Function GetMasterData(ByVal LieferantenNr As Integer, ByVal User As String) As MasterData_Response
            ' The declared type is the OleDb reader, so this is what FillSqlDataReader hands back.
            Dim mySqlDataReader As Data.OleDb.OleDbDataReader
            ' Built on the same database as the query, so the rights check and the read use one
            ' connection object.
            Dim myRegistration As New General.Registration(mydb)

            Dim Response As General.General_Response
            ' A structure is a value type, so every field starts at its default: Nothing for
            ' strings, 0 for integers, False for IsSuccessful. The blank assignments in the
            ' failure branches turn the strings into "" so callers don't receive Nothing.
            Dim MasterData As MasterData_Response

            Try
                ' The database is queried only if this check succeeds. Otherwise its status is
                ' handed on unchanged.
                Response = myRegistration.ValidateRight(User, "frmLieferanten")
                If Response.IsSuccessful Then
                    ' Str puts a leading space before non-negative numbers, so 42 yields the text
                    ' "... WHERE LieferantenNr= 42". A negative number such as -5 yields "=-5"
                    ' with no space.
                    mySqlDataReader = mydb.FillSqlDataReader("SELECT * FROM Lieferanten WHERE LieferantenNr=" & Str(LieferantenNr))
                    ' An empty result is not an error here. It leads to MessageID 411 with
                    ' IsSuccessful False.
                    If mySqlDataReader.HasRows Then
                        ' Only the first row is read; any further rows with the same number are
                        ' ignored.
                        mySqlDataReader.Read()
                        MasterData.IsSuccessful = True
                        ' Because of Str, the number 42 gives "Data set found for supplier 42",
                        ' with the space coming from Str.
                        MasterData.Message = "Data set found for supplier" & Str(LieferantenNr)
                        MasterData.MessageID = 410

                        ' This is assigned to an Integer without ToString. A NULL in this column
                        ' fails the conversion and ends in the catch with MessageID -1.
                        MasterData.LieferantenNr = mySqlDataReader.Item("LieferantenNr")
                        ' ToString on a database NULL gives "", so empty columns arrive as empty
                        ' strings and not as Nothing.
                        MasterData.KreditorNr = mySqlDataReader.Item("KreditorNr").ToString
                        MasterData.Lieferantenname = mySqlDataReader.Item("Lieferantenname").ToString
                        MasterData.Kontaktperson = mySqlDataReader.Item("Kontaktperson").ToString
                        MasterData.Adresse = mySqlDataReader.Item("Adresse").ToString
                        MasterData.Postleitzahl = mySqlDataReader.Item("Postleitzahl").ToString
                        MasterData.Ort = mySqlDataReader.Item("Ort").ToString
                        MasterData.Land = mySqlDataReader.Item("Land").ToString
                        MasterData.Telefonnummer = mySqlDataReader.Item("Telefonnummer").ToString
                        MasterData.Faxnummer = mySqlDataReader.Item("Faxnummer").ToString
                        MasterData.EmailAdresse = mySqlDataReader.Item("EmailAdresse").ToString
                        MasterData.Zahlungsfristen = mySqlDataReader.Item("Zahlungsfristen").ToString
                        MasterData.VSt = mySqlDataReader.Item("VSt").ToString
                    Else
                        ' Not found: Index and LieferantenNr stay 0, and the message repeats the
                        ' requested number with Str's leading space.
                        MasterData.IsSuccessful = False
                        MasterData.Message = "No data set found for supplier" & Str(LieferantenNr)
                        MasterData.MessageID = 411

                        ' Blanked so the response looks the same as in every other failure branch.
                        MasterData.KreditorNr = ""
                        MasterData.Lieferantenname = ""
                        MasterData.Kontaktperson = ""
                        MasterData.Adresse = ""
                        MasterData.Postleitzahl = ""
                        MasterData.Ort = ""
                        MasterData.Land = ""
                        MasterData.Telefonnummer = ""
                        MasterData.Faxnummer = ""
                        MasterData.EmailAdresse = ""
                        MasterData.Zahlungsfristen = ""
                        MasterData.VSt = ""
                    End If
                Else
                    ' A denied right passes the validation's own status and message ID through to
                    ' the caller.
                    MasterData.IsSuccessful = Response.IsSuccessful
                    MasterData.Message = Response.Message
                    MasterData.MessageID = Response.MessageID

                    MasterData.KreditorNr = ""
                    MasterData.Lieferantenname = ""
                    MasterData.Kontaktperson = ""
                    MasterData.Adresse = ""
                    MasterData.Postleitzahl = ""
                    MasterData.Ort = ""
                    MasterData.Land = ""
                    MasterData.Telefonnummer = ""
                    MasterData.Faxnummer = ""
                    MasterData.EmailAdresse = ""
                    MasterData.Zahlungsfristen = ""
                    MasterData.VSt = ""
                End If

                ' Reached only from the found, not-found and denied branches. Exceptions take the
                ' catch below.
                Return MasterData

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                MasterData.IsSuccessful = False
                ' Any exception in the Try lands here, including a missing column or a failed
                ' conversion. Its text is returned with MessageID -1.
                MasterData.Message = ex.Message
                MasterData.MessageID = -1

                ' Blanks, as in the other failure branches. Index and LieferantenNr keep their
                ' default of 0.
                MasterData.KreditorNr = ""
                MasterData.Lieferantenname = ""
                MasterData.Kontaktperson = ""
                MasterData.Adresse = ""
                MasterData.Postleitzahl = ""
                MasterData.Ort = ""
                MasterData.Land = ""
                MasterData.Telefonnummer = ""
                MasterData.Faxnummer = ""
                MasterData.EmailAdresse = ""
                MasterData.Zahlungsfristen = ""
                MasterData.VSt = ""

                Return MasterData
            End Try

        End Function

        ''' <summary>
        ''' reads a data set for a supplier of the database
        ''' </summary>
        ''' <param name="ConnectionString">Complete connection String of the database to connect to the database</param>
        ''' <param name="LieferantenNr">ID of supplier</param>
        ''' <param name="User">Name of user</param>
        ''' <param name="Password">Password of user</param>
        ''' <param name="DeviceID">Unique id of device that is connecting to web service</param>
        ''' <returns>Data set</returns>
        ''' <remarks>Additionally the permission to connect to the database and rights of user are validated</remarks>
        Public Shared Function GetMasterData(ByVal ConnectionString As String, ByVal LieferantenNr As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response
            ' These objects are created before the Try, so an exception from the constructors
            ' reaches the caller as an exception. No response is built for it.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            ' The instance call below uses this connection.
            Dim myMasterData As New Supplier.MasterData(mydb)

            Dim Response As General.General_Response
            Dim MasterData As MasterData_Response

            Try
                ' This check takes password and DeviceID as well. The instance call then runs
                ' ValidateRight on the same key, so a record is returned only when both checks
                ' succeed.
                Response = myRegistration.ValidateWebservicePermission(User, Password, "frmLieferanten", DeviceID)
                If Response.IsSuccessful Then
                    ' The instance result is returned as it is, with its own codes 410, 411 or -1.
                    MasterData = myMasterData.GetMasterData(LieferantenNr, User)
                Else
                    ' Permission denied: the validation status is copied, and the data fields are
                    ' blanked as below.
                    MasterData.IsSuccessful = Response.IsSuccessful
                    MasterData.Message = Response.Message
                    MasterData.MessageID = Response.MessageID

                    MasterData.KreditorNr = ""
                    MasterData.Lieferantenname = ""
                    MasterData.Kontaktperson = ""
                    MasterData.Adresse = ""
                    MasterData.Postleitzahl = ""
                    MasterData.Ort = ""
                    MasterData.Land = ""
                    MasterData.Telefonnummer = ""
                    MasterData.Faxnummer = ""
                    MasterData.EmailAdresse = ""
                    MasterData.Zahlungsfristen = ""
                    MasterData.VSt = ""
                End If

                ' The return value is fixed before Finally runs, so disposing mydb afterwards does
                ' not affect the returned structure.
                Return MasterData

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                MasterData.IsSuccessful = False
                ' This catches exceptions from the permission check. The instance call catches its
                ' own exceptions and reports them through its result.
                MasterData.Message = ex.Message
                MasterData.MessageID = -1

                MasterData.KreditorNr = ""
                MasterData.Lieferantenname = ""
                MasterData.Kontaktperson = ""
                MasterData.Adresse = ""
                MasterData.Postleitzahl = ""
                MasterData.Ort = ""
                MasterData.Land = ""
                MasterData.Telefonnummer = ""
                MasterData.Faxnummer = ""
                MasterData.EmailAdresse = ""
                MasterData.Zahlungsfristen = ""
                MasterData.VSt = ""

                Return MasterData
            Finally
                ' Finally runs on every exit from the Try, including the Return statements. The
                ' instance above uses this same mydb, so it must not be disposed before that call
                ' has finished.
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' list contact data of all suppliers in the database
        ''' </summary>
        ''' <param name="User">Name of user</param>
        ''' <returns>List set</returns>
        ''' <remarks>Additionally the rights of the user are validated</remarks>
        Public Function GetList(ByVal User As String) As MasterData_Response()
            ' Uses the instance database, which stays open after this method; closing it is left
            ' to the caller.
            Dim myRegistration As New General.Registration(mydb)

            Try
                ' The result of this check decides between the data branch and a one-element
                ' denied list.
                Dim Response As General.General_Response = myRegistration.ValidateRight(User, "frmLieferanten")
                Dim Sql As String
                Dim List() As MasterData_Response
                Dim myDataTable As DataTable

                If Response.IsSuccessful Then
                    ' The sort order fixes the array order: data rows appear by ascending
                    ' LieferantenNr.
                    Sql = "SELECT * FROM Lieferanten ORDER BY LieferantenNr"
                    ' The whole table is loaded at once; nothing is paged or limited.
                    myDataTable = mydb.FillDataTable(Sql)

                    ' get row count
                    If myDataTable.Rows.Count > 0 Then

                        ' ReDim takes the upper bound, so N rows give N+1 elements. For example, 3
                        ' rows give List(0) to List(3): a status entry plus three records.
                        ReDim List(myDataTable.Rows.Count)
                        ' Element 0 is only a status entry. Its row fields are blank and its Index
                        ' and LieferantenNr are 0.
                        List(0).IsSuccessful = True
                        ' With 3 rows this reads "List successful - Rows: 3", with the space
                        ' coming from Str.
                        List(0).Message = "List successful - Rows:" & Str(myDataTable.Rows.Count)
                        List(0).MessageID = 412

                        List(0).KreditorNr = ""
                        List(0).Lieferantenname = ""
                        List(0).Kontaktperson = ""
                        List(0).Adresse = ""
                        List(0).Postleitzahl = ""
                        List(0).Ort = ""
                        List(0).Land = ""
                        List(0).Telefonnummer = ""
                        List(0).Faxnummer = ""
                        List(0).EmailAdresse = ""
                        List(0).Zahlungsfristen = ""
                        List(0).VSt = ""

                        ' get data
                        For index = 1 To myDataTable.Rows.Count
                            ' Array slot index holds table row index-1, so List(1) comes from
                            ' Rows(0) and List(3) from Rows(2). Each data row repeats the success
                            ' status with MessageID 412.
                            List(index).IsSuccessful = True
                            List(index).Message = "List successful - Row:" & Str(index)
                            List(index).MessageID = 412
                            ' Index matches the array slot, so a caller can use it to refer back
                            ' to the position in this list.
                            List(index).Index = index

                            ' This is an implicit conversion, as in GetMasterData. A NULL fails
                            ' it, and the catch then returns a single error element in place of
                            ' the whole list.
                            List(index).LieferantenNr = myDataTable.Rows(index - 1).Item("LieferantenNr")
                            List(index).KreditorNr = myDataTable.Rows(index - 1).Item("KreditorNr").ToString
                            List(index).Lieferantenname = myDataTable.Rows(index - 1).Item("Lieferantenname").ToString
                            List(index).Kontaktperson = myDataTable.Rows(index - 1).Item("Kontaktperson").ToString
                            List(index).Adresse = myDataTable.Rows(index - 1).Item("Adresse").ToString
                            List(index).Postleitzahl = myDataTable.Rows(index - 1).Item("Postleitzahl").ToString
                            List(index).Ort = myDataTable.Rows(index - 1).Item("Ort").ToString
                            List(index).Land = myDataTable.Rows(index - 1).Item("Land").ToString
                            List(index).Telefonnummer = myDataTable.Rows(index - 1).Item("Telefonnummer").ToString
                            List(index).Faxnummer = myDataTable.Rows(index - 1).Item("Faxnummer").ToString
                            List(index).EmailAdresse = myDataTable.Rows(index - 1).Item("EmailAdresse").ToString
                            List(index).Zahlungsfristen = myDataTable.Rows(index - 1).Item("Zahlungsfristen").ToString
                            List(index).VSt = myDataTable.Rows(index - 1).Item("VSt").ToString
                        Next
                    Else
                        ' An empty table still counts as success. The single element carries
                        ' MessageID 413, so callers tell it apart from a denial by MessageID, not
                        ' by array length.
                        ReDim List(0)
                        List(0).IsSuccessful = True
                        List(0).Message = "List successful - No records"
                        List(0).MessageID = 413

                        List(0).KreditorNr = ""
                        List(0).Lieferantenname = ""
                        List(0).Kontaktperson = ""
                        List(0).Adresse = ""
                        List(0).Postleitzahl = ""
                        List(0).Ort = ""
                        List(0).Land = ""
                        List(0).Telefonnummer = ""
                        List(0).Faxnummer = ""
                        List(0).EmailAdresse = ""
                        List(0).Zahlungsfristen = ""
                        List(0).VSt = ""
                    End If
                Else
                    ' Denied: one element holding the validation status and no rows.
                    ReDim List(0)
                    List(0).IsSuccessful = Response.IsSuccessful
                    List(0).Message = Response.Message
                    List(0).MessageID = Response.MessageID

                    List(0).KreditorNr = ""
                    List(0).Lieferantenname = ""
                    List(0).Kontaktperson = ""
                    List(0).Adresse = ""
                    List(0).Postleitzahl = ""
                    List(0).Ort = ""
                    List(0).Land = ""
                    List(0).Telefonnummer = ""
                    List(0).Faxnummer = ""
                    List(0).EmailAdresse = ""
                    List(0).Zahlungsfristen = ""
                    List(0).VSt = ""
                End If

                ' Exceptions skip this and return a fresh one-element array, so a partly filled
                ' list never reaches the caller.
                Return List

            Catch sqlEx As Microsoft.Data.SqlClient.SqlException
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' This clause comes before the general one because VB uses the first matching
                ' Catch. A SqlException therefore reports MessageID -2, while everything else
                ' reports -1.
                List(0).IsSuccessful = False
                List(0).Message = sqlEx.Message
                List(0).MessageID = -2

                List(0).KreditorNr = ""
                List(0).Lieferantenname = ""
                List(0).Kontaktperson = ""
                List(0).Adresse = ""
                List(0).Postleitzahl = ""
                List(0).Ort = ""
                List(0).Land = ""
                List(0).Telefonnummer = ""
                List(0).Faxnummer = ""
                List(0).EmailAdresse = ""
                List(0).Zahlungsfristen = ""
                List(0).VSt = ""

                Return List

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' Any other exception reports its text with MessageID -1 in a single element.
                List(0).IsSuccessful = False
                List(0).Message = ex.Message
                List(0).MessageID = -1

                List(0).KreditorNr = ""
                List(0).Lieferantenname = ""
                List(0).Kontaktperson = ""
                List(0).Adresse = ""
                List(0).Postleitzahl = ""
                List(0).Ort = ""
                List(0).Land = ""
                List(0).Telefonnummer = ""
                List(0).Faxnummer = ""
                List(0).EmailAdresse = ""
                List(0).Zahlungsfristen = ""
                List(0).VSt = ""

                Return List
            End Try
        End Function

        ''' <summary>
        ''' list contact data of all suppliers in the database
        ''' </summary>
        ''' <param name="ConnectionString">Complete connection string of the database to connect to the database</param>
        ''' <param name="User">Name of user</param>
        ''' <param name="Password">Password of user</param>
        ''' <param name="DeviceID">Unique id of device that is connecting to web service</param>
        ''' <returns>List set</returns>
        ''' <remarks>Additionally the permission to connect to the database and rights of user are validated</remarks>
        Public Shared Function GetList(ByVal ConnectionString As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response()
            ' These objects are created outside the Try, so a constructor failure propagates to
            ' the caller. The Finally below does not run for it.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myMasterData As New Supplier.MasterData(mydb)

            Try
                ' This checks user, password and device; the instance GetList then checks the
                ' user's right again.
                Dim Response As General.General_Response = myRegistration.ValidateWebservicePermission(User, Password, "frmLieferanten", DeviceID)
                Dim List() As MasterData_Response

                If Response.IsSuccessful Then
                    ' Passed through unchanged: the caller gets the instance list with its own
                    ' status entry and codes 412, 413, -1 or -2.
                    List = myMasterData.GetList(User)
                Else
                    ' Denied: one element with the validation status, matching the shape of the
                    ' instance denial.
                    ReDim List(0)
                    List(0).IsSuccessful = Response.IsSuccessful
                    List(0).Message = Response.Message
                    List(0).MessageID = Response.MessageID

                    List(0).KreditorNr = ""
                    List(0).Lieferantenname = ""
                    List(0).Kontaktperson = ""
                    List(0).Adresse = ""
                    List(0).Postleitzahl = ""
                    List(0).Ort = ""
                    List(0).Land = ""
                    List(0).Telefonnummer = ""
                    List(0).Faxnummer = ""
                    List(0).EmailAdresse = ""
                    List(0).Zahlungsfristen = ""
                    List(0).VSt = ""
                End If

                ' The list is fixed before Finally disposes the database.
                Return List

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' Mainly reached by failures of the permission check, since the instance GetList
                ' catches its own exceptions.
                List(0).IsSuccessful = False
                List(0).Message = ex.Message
                List(0).MessageID = -1

                List(0).KreditorNr = ""
                List(0).Lieferantenname = ""
                List(0).Kontaktperson = ""
                List(0).Adresse = ""
                List(0).Postleitzahl = ""
                List(0).Ort = ""
                List(0).Land = ""
                List(0).Telefonnummer = ""
                List(0).Faxnummer = ""
                List(0).EmailAdresse = ""
                List(0).Zahlungsfristen = ""
                List(0).VSt = ""

                Return List
            Finally
                ' This is the only place the connection-string path releases its database, and it
                ' runs after the instance list is complete.
                mydb.Dispose()
            End Try
        End Function
    End Class
#End Region

End Class
