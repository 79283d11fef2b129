' Creates, updates and deletes workshop order headers in WerkstattauftragKopf. Create and update
' run parameterized OLE DB commands. Delete builds plain SQL strings, first refuses when
' abfr_wadetunion still holds rows for the order, and then removes documents, custom fields and
' the header in that order. Each operation has an instance method, which checks ValidateRight on
' the instance's database, and a Shared web-service entry. The Shared entry opens its own
' Database, checks ValidateWebservicePermission, delegates to an Orders built on that connection,
' and disposes it. SqlException yields MessageID -2 and any other failure yields -1.
Imports Microsoft.Data.SqlClient
Imports System.Text.Json
Imports System.DirectoryServices.AccountManagement
Imports System.Linq

Partial Public Class WorkshopERP

    Partial Public Class Orders

        ''' <summary>
        ''' Keeps the passed database for this instance's calls; the caller opens and disposes it.
        ''' </summary>
        Public Sub New(db As General.Database)
            Try
                mydb = db
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Turns an optional reference number into a column value: 12 stays 12, while 0 or -3
        ''' becomes DBNull. It is applied only to KFZNr and KundenNr, so PersonalID is stored as
        ''' passed, even when it is 0.
        ''' </summary>
        Private Function NullableReferenceValue(ByVal value As Integer) As Object
            If value > 0 Then
                Return value
            Else
                Return DBNull.Value
            End If
        End Function

        ''' <summary>
        ''' Inserts one order header after the "frmWAErfassen" check and returns the new row's
        ''' identity together with code 610.
        ''' </summary>
        Public Function CreateOrder(KFZNr As Integer, KundenNr As Integer, WANr As String, WABez As String, Kilometerstand As Integer, LauflEinheit As Integer, freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String, Datum As Date, _
                                          Zeitvorgabe As Integer, Erledigt As Boolean, Fremdauftrag As Boolean, PersonalID As Integer, TerminVon As Date, TerminBis As Date, Gebucht As Boolean, Standort As String, User As String) As General.Database.Insert_Response
            Dim reg As New General.Registration(mydb)
            Dim result As General.Database.Insert_Response
            Dim result1 As General.General_Response
            Dim SQLString As String
            Dim cmd As OleDb.OleDbCommand
            Dim reader As Data.OleDb.OleDbDataReader

            Try
                result1 = reg.ValidateRight(User, "frmWAErfassen")
                If result1.IsSuccessful = True Then
                    ' OLE DB matches "?" placeholders by position, not by the names given to Add.
                    ' The twenty Add calls below must therefore follow the column list exactly,
                    ' and swapping two of them would swap the stored values.
                    SQLString = "INSERT INTO WerkstattauftragKopf (KFZNr, KundenNr, WANr, WABez, Kilometerstand, LauflEinheit, freiesKennzeichen, freieZulassung, freieFahrgestellNr, Datum, Zeitvorgabe, Erledigt, " &
                                                      "Fremdauftrag, PersonalID, TerminVon, TerminBis, Gebucht, Standort, LetzterZugriff_Benutzer, LetzterZugriff_Datum) " &
                                                      "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    cmd = mydb.CreateCommand(SQLString)
                    With cmd.Parameters
                        .Add("@KFZNr", OleDb.OleDbType.Integer).Value = NullableReferenceValue(KFZNr)
                        .Add("@KundenNr", OleDb.OleDbType.Integer).Value = NullableReferenceValue(KundenNr)
                        ' If(x, "") turns a Nothing string into "", so text columns receive an
                        ' empty string rather than NULL.
                        .Add("@WANr", OleDb.OleDbType.VarChar).Value = If(WANr, "")
                        .Add("@WABez", OleDb.OleDbType.VarChar).Value = If(WABez, "")
                        .Add("@Kilometerstand", OleDb.OleDbType.Integer).Value = Kilometerstand
                        .Add("@LauflEinheit", OleDb.OleDbType.Integer).Value = LauflEinheit
                        .Add("@freiesKennzeichen", OleDb.OleDbType.VarChar).Value = If(freiesKennzeichen, "")
                        .Add("@freieZulassung", OleDb.OleDbType.VarChar).Value = If(freieZulassung, "")
                        .Add("@freieFahrgestellNr", OleDb.OleDbType.VarChar).Value = If(freieFahrgestellNr, "")
                        .Add("@Datum", OleDb.OleDbType.Date).Value = Datum
                        .Add("@Zeitvorgabe", OleDb.OleDbType.Integer).Value = Zeitvorgabe
                        .Add("@Erledigt", OleDb.OleDbType.Boolean).Value = Erledigt
                        .Add("@Fremdauftrag", OleDb.OleDbType.Boolean).Value = Fremdauftrag
                        .Add("@PersonalID", OleDb.OleDbType.Integer).Value = PersonalID
                        .Add("@TerminVon", OleDb.OleDbType.Date).Value = TerminVon
                        .Add("@TerminBis", OleDb.OleDbType.Date).Value = TerminBis
                        .Add("@Gebucht", OleDb.OleDbType.Boolean).Value = Gebucht
                        .Add("@Standort", OleDb.OleDbType.VarChar).Value = If(Standort, "")
                        .Add("@LetzterZugriff_Benutzer", OleDb.OleDbType.VarChar).Value = If(User, "")
                        ' The last-access time is this process's local clock, not a database-side
                        ' time.
                        .Add("@LetzterZugriff_Datum", OleDb.OleDbType.Date).Value = Now
                    End With
                    cmd.ExecuteNonQuery() ' Use ExecuteNonQuery for INSERT/UPDATE/DELETE
                    ' Return the ID of the inserted row
                    result1.IsSuccessful = True
                    result1.MessageID = 0
                    result1.Message = "Successfull"
                    ' @@IDENTITY gives the last identity value produced on the connection, so this
                    ' read depends on running on the same connection right after the insert.
                    ' Another insert on that connection in between would change the value
                    ' returned.
                    reader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    reader.Read()
                    result.Identity = reader.Item("ID")
                    reader.Close()
                    If result1.IsSuccessful = True Then
                        result.IsSuccessful = True
                        result.Message = "Order successfully created"
                        result.MessageID = 610
                    Else
                        result.IsSuccessful = result1.IsSuccessful
                        result.Message = result1.Message
                        result.MessageID = result1.MessageID
                    End If
                Else
                    ' A denied right is returned without running the insert, and Identity stays at
                    ' its default.
                    result.IsSuccessful = result1.IsSuccessful
                    result.Message = result1.Message
                    result.MessageID = result1.MessageID
                End If
            Catch ex As SqlException
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -2
            Catch ex As Exception
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -1
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Web-service entry point for order creation. It validates "frmWAErfassen" permission for
        ''' the device, then delegates. mydb is disposed only after the delegated call has returned.
        ''' </summary>
        Public Shared Function CreateOrder(ConnectionString As String, KFZNr As Integer, KundenNr As Integer, WANr As String, WABez As String, Kilometerstand As Integer, LauflEinheit As Integer, freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String, Datum As Date,
                                    Zeitvorgabe As Integer, Erledigt As Boolean, Fremdauftrag As Boolean, PersonalID As Integer, TerminVon As Date, TerminBis As Date, Gebucht As Boolean, Standort As String, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response
            ' Being Shared, this method has no instance field. mydb here is a new local connection
            ' that this call owns, shared by the Registration and the Orders created below.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myValidationResponse As General.General_Response
            Dim myOrders As New WorkshopERP.Orders(mydb)

            Try
                myValidationResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)

                If myValidationResponse.IsSuccessful = True Then
                    Return myOrders.CreateOrder(KFZNr, KundenNr, WANr, WABez, Kilometerstand, LauflEinheit, freiesKennzeichen, freieZulassung, freieFahrgestellNr, Datum,
                                    Zeitvorgabe, Erledigt, Fremdauftrag, PersonalID, TerminVon, TerminBis, Gebucht, Standort, User)
                Else
                    ' A failed web-service check is copied into the reply through the
                    ' function-name variable, which End Function returns.
                    CreateOrder.IsSuccessful = myValidationResponse.IsSuccessful
                    CreateOrder.Message = myValidationResponse.Message
                    CreateOrder.MessageID = myValidationResponse.MessageID
                End If
            Catch ex As Exception
                CreateOrder.IsSuccessful = False
                CreateOrder.Message = ex.Message
                CreateOrder.MessageID = -1
            Finally
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Overwrites every column of the header chosen by ID, so callers must pass the full
        ''' current values and not only the changed ones. A Nothing string becomes "", and each date
        ''' is written as given.
        ''' </summary>
        Public Function UpdateOrder(ID As Integer, KFZNr As Integer, KundenNr As Integer, WANr As String, WABez As String, Kilometerstand As Integer, LauflEinheit As Integer, freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String, Datum As Date, _
                                          Zeitvorgabe As Integer, Erledigt As Boolean, Fremdauftrag As Boolean, PersonalID As Integer, TerminVon As Date, TerminBis As Date, Gebucht As Boolean, Standort As String, User As String) As General.General_Response
            Dim reg As New General.Registration(mydb)
            Dim result, result1 As General.General_Response
            Dim SQLString As String
            Dim cmd As OleDb.OleDbCommand

            Try
                result1 = reg.ValidateRight(User, "frmWAErfassen")
                If result1.IsSuccessful = True Then
                    Dim kfzNrValue As Object = NullableReferenceValue(KFZNr) ' Use the helper function
                    Dim kundenNrValue As Object = NullableReferenceValue(KundenNr)

                    ' Set the actual value if KFZNr is less than or equal to 0
                    If KFZNr <= 0 And KundenNr > 0 Then
                        ' As in CreateOrder, both references are stored. Examples: KFZNr=12,
                        ' KundenNr=5 gives 12/5; KFZNr=0, KundenNr=5 gives NULL/5; both 0 gives
                        ' NULL/NULL.
                        kfzNrValue = DBNull.Value
                        kundenNrValue = KundenNr
                    End If

                    ' ID is the last placeholder because it belongs to the WHERE clause. Its Add
                    ' call must therefore stay after the twenty SET values.
                    SQLString = "UPDATE WerkstattauftragKopf SET KFZNr=?, KundenNr=?, WANr=?, WABez=?, Kilometerstand=?, LauflEinheit=?, freiesKennzeichen=?, freieZulassung=?, freieFahrgestellNr=?, Datum=?, Zeitvorgabe=?, Erledigt=?, Fremdauftrag=?, PersonalID=?, TerminVon=?, TerminBis=?, Gebucht=?, Standort=?, LetzterZugriff_Benutzer=?, LetzterZugriff_Datum=? WHERE ID=?"
                    cmd = mydb.CreateCommand(SQLString)
                    With cmd.Parameters
                        .Add("@KFZNr", OleDb.OleDbType.Integer).Value = kfzNrValue
                        .Add("@KundenNr", OleDb.OleDbType.Integer).Value = kundenNrValue
                        .Add("@WANr", OleDb.OleDbType.VarChar).Value = If(WANr, "")
                        .Add("@WABez", OleDb.OleDbType.VarChar).Value = If(WABez, "")
                        .Add("@Kilometerstand", OleDb.OleDbType.Integer).Value = Kilometerstand
                        .Add("@LauflEinheit", OleDb.OleDbType.Integer).Value = LauflEinheit
                        .Add("@freiesKennzeichen", OleDb.OleDbType.VarChar).Value = If(freiesKennzeichen, "")
                        .Add("@freieZulassung", OleDb.OleDbType.VarChar).Value = If(freieZulassung, "")
                        .Add("@freieFahrgestellNr", OleDb.OleDbType.VarChar).Value = If(freieFahrgestellNr, "")
                        .Add("@Datum", OleDb.OleDbType.Date).Value = Datum
                        .Add("@Zeitvorgabe", OleDb.OleDbType.Integer).Value = Zeitvorgabe
                        .Add("@Erledigt", OleDb.OleDbType.Boolean).Value = Erledigt
                        .Add("@Fremdauftrag", OleDb.OleDbType.Boolean).Value = Fremdauftrag
                        .Add("@PersonalID", OleDb.OleDbType.Integer).Value = PersonalID
                        .Add("@TerminVon", OleDb.OleDbType.Date).Value = TerminVon
                        .Add("@TerminBis", OleDb.OleDbType.Date).Value = TerminBis
                        .Add("@Gebucht", OleDb.OleDbType.Boolean).Value = Gebucht
                        .Add("@Standort", OleDb.OleDbType.VarChar).Value = If(Standort, "")
                        .Add("@LetzterZugriff_Benutzer", OleDb.OleDbType.VarChar).Value = If(User, "")
                        .Add("@LetzterZugriff_Datum", OleDb.OleDbType.Date).Value = Now
                        .Add("@ID", OleDb.OleDbType.Integer).Value = ID
                    End With
                    cmd.ExecuteNonQuery() ' Use ExecuteNonQuery for INSERT/UPDATE/DELETE
                    ' The row count from ExecuteNonQuery is not read, so success with code 611 is
                    ' reported whenever the statement runs without an exception, even if ID
                    ' matched no row.
                    result1.IsSuccessful = True
                    result1.MessageID = 0
                    result1.Message = "Successfull"
                    If result1.IsSuccessful = True Then
                        result.IsSuccessful = True
                        result.Message = "Order successfully updated"
                        result.MessageID = 611
                    Else
                        result.IsSuccessful = result1.IsSuccessful
                        result.Message = result1.Message
                        result.MessageID = result1.MessageID
                    End If
                Else
                    ' The validation reply from ValidateRight is forwarded when the user lacks
                    ' "frmWAErfassen".
                    result.IsSuccessful = result1.IsSuccessful
                    result.Message = result1.Message
                    result.MessageID = result1.MessageID
                End If
            Catch ex As SqlException
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -2
            Catch ex As Exception
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -1
            End Try

            Return result
        End Function



        ''' <summary>
        ''' This entry takes DateTime where the instance method takes Date; in VB these are the same
        ''' type. The reply is held in myUpdateResponse so that it can be returned after Finally has
        ''' disposed the connection.
        ''' </summary>
        Public Shared Function UpdateOrder(ConnectionString As String, ID As Integer, KFZNr As Integer, KundenNr As Integer, WANr As String, WABez As String, Kilometerstand As Integer, LauflEinheit As Integer, freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String,
            Datum As DateTime, Zeitvorgabe As Integer, Erledigt As Boolean, Fremdauftrag As Boolean, PersonalID As Integer, TerminVon As DateTime, TerminBis As DateTime, Gebucht As Boolean, Standort As String, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim myUpdateResponse As General.General_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myValidationResponse As General.General_Response


            Dim myOrders As New Orders(mydb)
            Try
                myValidationResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myValidationResponse.IsSuccessful = True Then
                    myUpdateResponse = myOrders.UpdateOrder(ID, KFZNr, KundenNr, WANr, WABez, Kilometerstand, LauflEinheit, freiesKennzeichen, freieZulassung, freieFahrgestellNr, Datum, Zeitvorgabe, Erledigt, Fremdauftrag, PersonalID, TerminVon, TerminBis, Gebucht, Standort, User)
                Else
                    myUpdateResponse.IsSuccessful = myValidationResponse.IsSuccessful
                    myUpdateResponse.Message = myValidationResponse.Message
                    myUpdateResponse.MessageID = myValidationResponse.MessageID
                End If

            Catch ex As Exception
                myUpdateResponse.IsSuccessful = False
                myUpdateResponse.Message = ex.Message
                myUpdateResponse.MessageID = -1
            Finally
                mydb.Dispose()
            End Try
            Return myUpdateResponse
        End Function


        ''' <summary>
        ''' Deletion requires "frmWerkstattauftrag", unlike create and update, which check
        ''' "frmWAErfassen".
        ''' </summary>
        Public Function DeleteOrder(ID As Integer, User As String) As General.General_Response
            Dim myDeleteResponse As General.General_Response
            Dim myRegistration As New General.Registration(mydb)


            Try


                Dim myResponse As General.General_Response = myRegistration.ValidateRight(User, "frmWerkstattauftrag")

                If myResponse.IsSuccessful Then

                    Dim myCheckPositions As OleDb.OleDbDataReader
                    ' Any row in abfr_wadetunion for this WAID blocks the delete with code 617.
                    ' Exit Try then jumps past all the DELETE statements straight to the Return.
                    myCheckPositions = mydb.FillSqlDataReader("SELECT * FROM abfr_wadetunion WHERE WAID=" & ID)

                    If myCheckPositions.HasRows = True Then
                        myDeleteResponse.IsSuccessful = False
                        myDeleteResponse.Message = "Order not deleted - Positions present"
                        myDeleteResponse.MessageID = 617
                        Exit Try
                    End If

                    Dim SQL As String

                    ' Documents and custom fields are removed before the order header. Each
                    ' delete runs only when the one before succeeded, so a failure decides the reply.
                    SQL = "DELETE FROM WerkstattauftragDokumente WHERE WAID=" & Str(ID)
                    myResponse = mydb.ExecuteSQL(SQL)
                    SQL = "DELETE FROM WerkstattauftragFreifelder WHERE WAID=" & Str(ID)
                    If myResponse.IsSuccessful Then myResponse = mydb.ExecuteSQL(SQL)
                    SQL = "DELETE FROM WerkstattauftragKopf WHERE ID=" & Str(ID)

                    If myResponse.IsSuccessful Then myResponse = mydb.ExecuteSQL(SQL)


                    ' The three statements run one by one, so when the header delete fails, the
                    ' documents and custom fields removed before it are already gone. The reply
                    ' then carries that statement's own Message and MessageID.
                    If myResponse.IsSuccessful Then
                        myDeleteResponse.IsSuccessful = True
                        myDeleteResponse.Message = "Order successfully deleted"
                        myDeleteResponse.MessageID = 612
                    Else
                        myDeleteResponse.IsSuccessful = myResponse.IsSuccessful
                        myDeleteResponse.Message = myResponse.Message
                        myDeleteResponse.MessageID = myResponse.MessageID
                    End If

                Else
                    myDeleteResponse.IsSuccessful = myResponse.IsSuccessful
                    myDeleteResponse.Message = myResponse.Message
                    myDeleteResponse.MessageID = myResponse.MessageID
                End If
            Catch sqlex As SqlException
                myDeleteResponse.IsSuccessful = False
                myDeleteResponse.Message = sqlex.Message
                myDeleteResponse.MessageID = -2
            Catch ex As Exception
                myDeleteResponse.IsSuccessful = False
                myDeleteResponse.Message = ex.Message
                myDeleteResponse.MessageID = -1

            End Try

            Return myDeleteResponse

        End Function

        ''' <summary>
        ''' The permission check uses the same "frmWerkstattauftrag" right as the instance method,
        ''' so the web check and ValidateRight agree on what is required.
        ''' </summary>
        Public Shared Function DeleteOrder(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim myDeleteResponse As General.General_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myValidationResponse As General.General_Response
            Dim myorders As New Orders(mydb)
            Try
                ' ValidateWebservicePermission checks User, Password and DeviceID. Only when it
                ' passes does the instance method run its own ValidateRight and the position
                ' check.
                myValidationResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If myValidationResponse.IsSuccessful = True Then
                    myDeleteResponse = myorders.DeleteOrder(ID, User)
                Else
                    myDeleteResponse.IsSuccessful = myValidationResponse.IsSuccessful
                    myDeleteResponse.Message = myValidationResponse.Message
                    myDeleteResponse.MessageID = myValidationResponse.MessageID
                End If

            Catch ex As Exception
                myDeleteResponse.IsSuccessful = False
                myDeleteResponse.Message = ex.Message
                myDeleteResponse.MessageID = -1
            Finally
                ' Disposal runs after DeleteOrder has finished with the connection, and the held
                ' reply is returned afterwards.
                mydb.Dispose()
            End Try
            Return myDeleteResponse
        End Function
    End Class

End Class
