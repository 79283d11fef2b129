' Reads vehicle master data from abfr_fahrzeugliste and returns it as status-carrying structures,
' either one record or a list of all vehicles. The shared overloads build a General.Database from
' a connection string and check web service permission. They then delegate to the instance
' overloads on that database and dispose it in Finally. The instance overloads check the user's
' right under the key frmFahrzeuge before querying. Numeric columns are parsed with
' Integer.TryParse, and a NULL Zulassung is skipped, so empty values become 0 or the default date
' instead of errors. Status and message IDs follow the same scheme as the supplier code, with 400
' to 403.
Imports Microsoft.Data.SqlClient

''' <summary>
''' Serves only as a container; all vehicle logic sits in the nested MasterData class.
''' </summary>
Public Class Vehicle

#Region "Master Data"
    ''' <summary>
    ''' Instance members use the database handed in and leave its disposal to the caller. The shared
    ''' members create, pass on and dispose their own database.
    ''' </summary>
    Public Class MasterData
        ''' <summary>
        ''' Each instance keeps the database it was given.
        ''' </summary>
        Private mydb As General.Database

        ''' <summary>
        ''' This serves as a single record, a list status entry or an error result. The status
        ''' fields come first, followed by the row fields.
        ''' </summary>
        Public Structure MasterData_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer

            ''' <summary>
            ''' Set only for data rows of GetList, counting from 1. Otherwise it is 0.
            ''' </summary>
            Public Index As Integer
            ''' <summary>
            ''' This and the other integer fields come from TryParse, so they are 0 when the column
            ''' is NULL or not an integer.
            ''' </summary>
            Public KFZNr As Integer
            Public Kennzeichen As String
            Public Hersteller As String
            Public Modell As String
            Public FahrgestellNr As String
            ''' <summary>
            ''' A Date is a value type. When the column is NULL or no row was read, it keeps its
            ''' default, the minimum DateTime value.
            ''' </summary>
            Public Zulassung As Date
            Public Fahrzeugart As String
            Public Kostenstelle As String
            ''' <summary>
            ''' Kilometerstand and LauflEinheit are parsed the same way and are 0 for a NULL or
            ''' non-integer value.
            ''' </summary>
            Public Kilometerstand As Integer
            Public LauflEinheit As Integer
            ''' <summary>
            ''' Stays 0 when the vehicle has no value in StandardAnhängerID.
            ''' </summary>
            Public StandardAnhängerID As Integer
            Public EquipmentId As String
        End Structure

        ''' <summary>
        ''' Stores db for the methods of this instance.
        ''' </summary>
        Public Sub New(ByVal db As General.Database)
            ' Only the reference is stored; nothing is opened or validated here.
            Try
                mydb = db
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' reads a data set for a vehicle of the database
        ''' </summary>
        ''' <param name="KFZNr">ID of vehicle</param>
        ''' <param name="User">Name of user</param>
        ''' <returns>Data set</returns>
        ''' <remarks>Additionally the rights of the user are validated</remarks>
        Public Function GetMasterData(ByVal KFZNr As Integer, ByVal User As String) As MasterData_Response
            ' The declared type is the OleDb reader that FillSqlDataReader hands back.
            Dim mySqlDataReader As Data.OleDb.OleDbDataReader
            Dim myRegistration As New General.Registration(mydb)

            Dim Response As General.General_Response
            ' Value-type structure: its strings start as Nothing, its numbers as 0, Zulassung as
            ' the minimum date and IsSuccessful as False.
            Dim MasterData As MasterData_Response

            Try
                ' The query runs only if the user holds the right under frmFahrzeuge. Otherwise
                ' the validation status is returned.
                Response = myRegistration.ValidateRight(User, "frmFahrzeuge")
                If Response.IsSuccessful Then
                    ' Str puts a leading space before non-negative numbers, so 17 gives "... WHERE
                    ' KFZNr= 17".
                    mySqlDataReader = mydb.FillSqlDataReader("SELECT * FROM abfr_fahrzeugliste WHERE KFZNr=" & Str(KFZNr))
                    If mySqlDataReader.HasRows Then
                        ' Only the first matching row is read.
                        mySqlDataReader.Read()
                        MasterData.IsSuccessful = True
                        ' For 17 this reads "Data set found for vehicle 17", with the space coming
                        ' from Str.
                        MasterData.Message = "Data set found for vehicle" & Str(KFZNr)
                        MasterData.MessageID = 400

                        Dim myKFZNr As Integer = 0
                        ' Going through ToString and TryParse means a NULL becomes "" and gives 0
                        ' instead of throwing. The supplier code converts its number directly
                        ' instead.
                        Integer.TryParse(mySqlDataReader.Item("KFZNr").ToString, myKFZNr)
                        MasterData.KFZNr = myKFZNr

                        MasterData.Kennzeichen = mySqlDataReader.Item("Kennzeichen").ToString
                        MasterData.Hersteller = mySqlDataReader.Item("Hersteller").ToString
                        ' Modell is filled from the column Typ, so the field name differs from the
                        ' column name.
                        MasterData.Modell = mySqlDataReader.Item("Typ").ToString
                        MasterData.FahrgestellNr = mySqlDataReader.Item("FahrgestellNr").ToString

                        ' A NULL leaves the default date. A value that can't convert to Date
                        ' throws and ends in the general catch with MessageID -1.
                        If Not IsDBNull(mySqlDataReader.Item("Zulassung")) Then
                            MasterData.Zulassung = CType(mySqlDataReader.Item("Zulassung"), Date)
                        End If

                        ' Fahrzeugart is filled from the column Kostenträger, not from a column of
                        ' its own name.
                        MasterData.Fahrzeugart = mySqlDataReader.Item("Kostenträger").ToString
                        MasterData.Kostenstelle = mySqlDataReader.Item("Kostenstelle").ToString

                        Dim myKilometerstand As Integer = 0
                        ' For example, "15000" gives 15000, while "12.5" or a NULL gives 0,
                        ' because TryParse accepts whole numbers only and leaves 0 on failure.
                        Integer.TryParse(mySqlDataReader.Item("Kilometerstand").ToString, myKilometerstand)
                        MasterData.Kilometerstand = myKilometerstand

                        Dim myLauflEinheit As Integer = 0
                        ' LauflEinheit is parsed the same way, so a missing or non-integer value
                        ' gives 0.
                        Integer.TryParse(mySqlDataReader.Item("LauflEinheit").ToString, myLauflEinheit)
                        MasterData.LauflEinheit = myLauflEinheit

                        Dim myStandardAnhängerID As Integer = 0
                        ' The NULL check keeps the initial 0. TryParse alone would also yield 0
                        ' for the empty string.
                        If Not IsDBNull(mySqlDataReader.Item("StandardAnhängerID")) Then
                            Integer.TryParse(mySqlDataReader.Item("StandardAnhängerID").ToString, myStandardAnhängerID)
                        End If
                        MasterData.StandardAnhängerID = myStandardAnhängerID

                        ' ToString turns a NULL into "".
                        MasterData.EquipmentId = mySqlDataReader.Item("EquipmentId").ToString
                    Else
                        ' Not found: MessageID 401. The numeric fields stay 0 and Zulassung stays
                        ' at the default date.
                        MasterData.IsSuccessful = False
                        MasterData.Message = "No data set found for vehicle" & Str(KFZNr)
                        MasterData.MessageID = 401

                        ' The strings are blanked to "", while the numbers and the date keep their
                        ' defaults.
                        MasterData.Kennzeichen = ""
                        MasterData.Hersteller = ""
                        MasterData.Modell = ""
                        MasterData.FahrgestellNr = ""
                        MasterData.Fahrzeugart = ""
                        MasterData.Kostenstelle = ""
                        MasterData.EquipmentId = ""
                    End If
                Else
                    ' A denied right returns the validation's status and message ID unchanged.
                    MasterData.IsSuccessful = Response.IsSuccessful
                    MasterData.Message = Response.Message
                    MasterData.MessageID = Response.MessageID

                    MasterData.Kennzeichen = ""
                    MasterData.Hersteller = ""
                    MasterData.Modell = ""
                    MasterData.FahrgestellNr = ""
                    MasterData.Fahrzeugart = ""
                    MasterData.Kostenstelle = ""
                    MasterData.EquipmentId = ""
                End If

                ' Exceptions bypass this and go to one of the catches below.
                Return MasterData

            Catch sqlEx As Microsoft.Data.SqlClient.SqlException
                ' This catch is placed before the general one because VB takes the first matching
                ' Catch. SQL errors report -2, all others -1.
                MasterData.IsSuccessful = False
                MasterData.Message = sqlEx.Message
                MasterData.MessageID = -2

                MasterData.Kennzeichen = ""
                MasterData.Hersteller = ""
                MasterData.Modell = ""
                MasterData.FahrgestellNr = ""
                MasterData.Fahrzeugart = ""
                MasterData.Kostenstelle = ""
                MasterData.EquipmentId = ""

                Return MasterData

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                MasterData.IsSuccessful = False
                ' Any other exception, such as a missing column or a failed date conversion,
                ' reports its text with -1.
                MasterData.Message = ex.Message
                MasterData.MessageID = -1

                MasterData.Kennzeichen = ""
                MasterData.Hersteller = ""
                MasterData.Modell = ""
                MasterData.FahrgestellNr = ""
                MasterData.Fahrzeugart = ""
                MasterData.Kostenstelle = ""
                MasterData.EquipmentId = ""

                Return MasterData
            End Try

        End Function

        ''' <summary>
        ''' reads a data set for a vehicle of the database
        ''' </summary>
        ''' <param name="ConnectionString">Complete connection string of the database to connect to the database</param>
        ''' <param name="KFZNr">ID of vehicle</param>
        ''' <param name="User">Name of user</param>
        ''' <param name="Password">Password of user</param>
        ''' <param name="DeviceID">Unique id of device that is connecting to web service</param>
        ''' <returns>Data set</returns>
        ''' <remarks>Additionally the permission to connect to the database and rights of user are validated</remarks>
        Public Shared Function GetMasterData(ByVal ConnectionString As String, ByVal KFZNr As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response
            ' Created before the Try, so a constructor failure reaches the caller as an exception
            ' and Finally does not dispose anything.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myMasterData As New Vehicle.MasterData(mydb)

            Dim Response As General.General_Response
            Dim MasterData As MasterData_Response

            Try
                ' This checks user, password and device. The instance call checks the user's right
                ' again on the same key, so both must pass.
                Response = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeuge", DeviceID)
                If Response.IsSuccessful Then
                    ' The instance result, with its codes 400, 401, -1 or -2, is returned
                    ' unchanged.
                    MasterData = myMasterData.GetMasterData(KFZNr, User)
                Else
                    ' Denied: the validation status is copied and the strings are blanked.
                    MasterData.IsSuccessful = Response.IsSuccessful
                    MasterData.Message = Response.Message
                    MasterData.MessageID = Response.MessageID

                    MasterData.Kennzeichen = ""
                    MasterData.Hersteller = ""
                    MasterData.Modell = ""
                    MasterData.FahrgestellNr = ""
                    MasterData.Fahrzeugart = ""
                    MasterData.Kostenstelle = ""
                    MasterData.EquipmentId = ""
                End If

                ' The value is fixed before Finally disposes mydb.
                Return MasterData

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                MasterData.IsSuccessful = False
                ' This is reached mainly from the permission check, since the instance call
                ' catches its own exceptions.
                MasterData.Message = ex.Message
                MasterData.MessageID = -1

                MasterData.Kennzeichen = ""
                MasterData.Hersteller = ""
                MasterData.Modell = ""
                MasterData.FahrgestellNr = ""
                MasterData.Fahrzeugart = ""
                MasterData.Kostenstelle = ""
                MasterData.EquipmentId = ""

                Return MasterData
            Finally
                ' Finally runs after the instance call on every exit from the Try, so the shared
                ' database is released only once the record has been read.
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' list master data of all vehicles in the database
        ''' </summary>
        ''' <param name="User">Name of user</param>
        ''' <returns>List set</returns>
        ''' <remarks>Additionally the rights of the user are validated</remarks>
        Public Function GetList(ByVal User As String) As MasterData_Response()
            ' Array layout matches the supplier list: status entry at 0 and rows in 1 to N. An
            ' empty table gives a single success element with 403. mydb is disposed only where a
            ' caller does it, as the shared GetList does.
            Dim myRegistration As New General.Registration(mydb)

            ' A denied right, an empty table and any exception each produce exactly one element.
            Try
                ' The rights check runs before any query. On failure no table is loaded.
                Dim Response As General.General_Response = myRegistration.ValidateRight(User, "frmFahrzeuge")
                Dim List() As MasterData_Response
                Dim myDataTable As DataTable

                If Response.IsSuccessful Then
                    ' Rows are ordered by KFZNr, which fixes the order of slots 1 to N.
                    myDataTable = mydb.FillDataTable("SELECT * FROM abfr_fahrzeugliste ORDER BY KFZNr")

                    ' get row count
                    If myDataTable.Rows.Count > 0 Then

                        ' The upper bound equals the row count, so 5 rows give List(0) to List(5),
                        ' six elements.
                        ReDim List(myDataTable.Rows.Count)
                        List(0).IsSuccessful = True
                        ' For 5 rows this reads "List successful - Rows: 5".
                        List(0).Message = "List successful - Rows:" & Str(myDataTable.Rows.Count)
                        List(0).MessageID = 402

                        List(0).Kennzeichen = ""
                        List(0).Hersteller = ""
                        List(0).Modell = ""
                        List(0).FahrgestellNr = ""
                        List(0).Fahrzeugart = ""
                        List(0).Kostenstelle = ""

                        ' get data
                        For index = 1 To myDataTable.Rows.Count
                            ' Slot index is filled from table row index-1, so List(1) holds
                            ' Rows(0). Each data row carries MessageID 402 and its slot number in
                            ' Index.
                            List(index).IsSuccessful = True
                            List(index).Message = "List successful - Row:" & Str(index)
                            List(index).MessageID = 402
                            List(index).Index = index

                            Dim myKFZNr As Integer = 0
                            ' NULL or non-integer values become 0 here instead of throwing, as in
                            ' GetMasterData.
                            Integer.TryParse(myDataTable.Rows(index - 1).Item("KFZNr").ToString, myKFZNr)
                            List(index).KFZNr = myKFZNr
                            List(index).Kennzeichen = myDataTable.Rows(index - 1).Item("Kennzeichen").ToString
                            List(index).Hersteller = myDataTable.Rows(index - 1).Item("Hersteller").ToString
                            ' Typ feeds Modell, as in the single-record read.
                            List(index).Modell = myDataTable.Rows(index - 1).Item("Typ").ToString
                            List(index).FahrgestellNr = myDataTable.Rows(index - 1).Item("FahrgestellNr").ToString
                            ' Rows with a NULL date keep the minimum DateTime value in Zulassung.
                            If Not IsDBNull(myDataTable.Rows(index - 1).Item("Zulassung")) Then
                                List(index).Zulassung = CType(myDataTable.Rows(index - 1).Item("Zulassung"), Date)
                            End If
                            ' Kostenträger feeds Fahrzeugart, as in the single-record read.
                            List(index).Fahrzeugart = myDataTable.Rows(index - 1).Item("Kostenträger").ToString
                            List(index).Kostenstelle = myDataTable.Rows(index - 1).Item("Kostenstelle").ToString

                            Dim myKilometerstand As Integer = 0
                            ' For example, "15000" gives 15000, while a NULL or "12.5" gives 0.
                            Integer.TryParse(myDataTable.Rows(index - 1).Item("Kilometerstand").ToString, myKilometerstand)
                            List(index).Kilometerstand = myKilometerstand

                            Dim myLauflEinheit As Integer = 0
                            Integer.TryParse(myDataTable.Rows(index - 1).Item("LauflEinheit").ToString, myLauflEinheit)
                            List(index).LauflEinheit = myLauflEinheit

                            Dim myStandardAnhängerID As Integer = 0
                            ' A NULL keeps 0; otherwise the text is parsed, and 0 remains if it is
                            ' not an integer.
                            If Not IsDBNull(myDataTable.Rows(index - 1).Item("StandardAnhängerID")) Then
                                Integer.TryParse(myDataTable.Rows(index - 1).Item("StandardAnhängerID").ToString, myStandardAnhängerID)
                            End If
                            List(index).StandardAnhängerID = myStandardAnhängerID

                            List(index).EquipmentId = myDataTable.Rows(index - 1).Item("EquipmentId").ToString
                        Next
                    Else
                        ReDim List(0)
                        List(0).IsSuccessful = True
                        List(0).Message = "List successful - No records"
                        List(0).MessageID = 403

                        List(0).Kennzeichen = ""
                        List(0).Hersteller = ""
                        List(0).Modell = ""
                        List(0).FahrgestellNr = ""
                        List(0).Fahrzeugart = ""
                        List(0).Kostenstelle = ""
                        List(0).EquipmentId = ""
                    End If
                Else
                    ReDim List(0)
                    ' Set to False directly. On this branch the validation reported failure, so
                    ' the value is the same as copying it.
                    List(0).IsSuccessful = False
                    List(0).Message = Response.Message
                    List(0).MessageID = Response.MessageID

                    List(0).Kennzeichen = ""
                    List(0).Hersteller = ""
                    List(0).Modell = ""
                    List(0).FahrgestellNr = ""
                    List(0).Fahrzeugart = ""
                    List(0).Kostenstelle = ""
                    List(0).EquipmentId = ""
                End If

                ' Exceptions skip this and return a new single-element array, so a partly filled
                ' list is never returned.
                Return List

            Catch sqlEx As Microsoft.Data.SqlClient.SqlException
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' A SQL error replaces the whole list with one element carrying MessageID -2.
                List(0).IsSuccessful = False
                List(0).Message = sqlEx.Message
                List(0).MessageID = -2

                List(0).Kennzeichen = ""
                List(0).Hersteller = ""
                List(0).Modell = ""
                List(0).FahrgestellNr = ""
                List(0).Fahrzeugart = ""
                List(0).Kostenstelle = ""
                List(0).EquipmentId = ""

                Return List

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' Any other error, such as a bad date, replaces the whole list with one element
                ' carrying -1.
                List(0).IsSuccessful = False
                List(0).Message = ex.Message
                List(0).MessageID = -1

                List(0).Kennzeichen = ""
                List(0).Hersteller = ""
                List(0).Modell = ""
                List(0).FahrgestellNr = ""
                List(0).Fahrzeugart = ""
                List(0).Kostenstelle = ""
                List(0).EquipmentId = ""

                Return List
            End Try
        End Function

        ''' <summary>
        ''' list master data of all vehicles in the database
        ''' </summary>
        ''' <param name="ConnectionString">Complete connection string of the database to connect to the database</param>
        ''' <param name="User">Name of user</param>
        ''' <param name="Password">Password of user</param>
        ''' <param name="DeviceID">Unique id of device that is connecting to web service</param>
        ''' <returns>List set</returns>
        ''' <remarks>Additionally the permission to connect to the database and rights of user are validated</remarks>
        Public Shared Function GetList(ByVal ConnectionString As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response()
            ' Created outside the Try, so constructor failures propagate to the caller.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myMasterData As New Vehicle.MasterData(mydb)

            Try
                ' This checks user, password and device; the instance GetList then checks the
                ' user's right again.
                Dim Response As General.General_Response = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeuge", DeviceID)
                Dim List() As MasterData_Response

                If Response.IsSuccessful Then
                    ' The instance list, including its status entry at index 0, is returned
                    ' unchanged.
                    List = myMasterData.GetList(User)
                Else
                    ' Denied: one element with the validation status.
                    ReDim List(0)
                    List(0).IsSuccessful = Response.IsSuccessful
                    List(0).Message = Response.Message
                    List(0).MessageID = Response.MessageID

                    List(0).Kennzeichen = ""
                    List(0).Hersteller = ""
                    List(0).Modell = ""
                    List(0).FahrgestellNr = ""
                    List(0).Fahrzeugart = ""
                    List(0).Kostenstelle = ""
                    List(0).EquipmentId = ""
                End If

                ' The list is complete before Finally disposes the database it was read from.
                Return List

            Catch ex As Exception
                ' Fehlermeldung zurückgeben
                Dim List(0) As MasterData_Response
                ' This covers failures of the permission check; the instance GetList handles its
                ' own exceptions.
                List(0).IsSuccessful = False
                List(0).Message = ex.Message
                List(0).MessageID = -1

                List(0).Kennzeichen = ""
                List(0).Hersteller = ""
                List(0).Modell = ""
                List(0).FahrgestellNr = ""
                List(0).Fahrzeugart = ""
                List(0).Kostenstelle = ""
                List(0).EquipmentId = ""

                Return List
            Finally
                ' The connection-string path releases its database here after the instance has
                ' finished with it.
                mydb.Dispose()
            End Try
        End Function
    End Class

#End Region

End Class
