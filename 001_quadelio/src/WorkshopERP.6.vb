Imports Microsoft.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Linq
Imports System.Text.Json

Partial Public Class WorkshopERP
    Partial Public Class Orders


        ''' <summary>
        ''' Web service entry point. The caller's user, password and device are checked against the
        ''' "frmWAErfassen" permission before any update. The database is disposed in Finally on
        ''' every path, including failures.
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
                    ' On a refused permission, the validation result is passed back unchanged, so
                    ' the caller sees that check's message and ID.
                    myUpdateResponse.IsSuccessful = myValidationResponse.IsSuccessful
                    myUpdateResponse.Message = myValidationResponse.Message
                    myUpdateResponse.MessageID = myValidationResponse.MessageID
                End If

            Catch ex As Exception
                myUpdateResponse.IsSuccessful = False
                myUpdateResponse.Message = ex.Message
                ' -1 marks an exception here rather than a business result.
                myUpdateResponse.MessageID = -1
            Finally
                mydb.Dispose()
            End Try
            Return myUpdateResponse
        End Function


        ''' <summary>
        ''' Deletes an order only if it has no positions. This checks the user's right by name only,
        ''' with no password or device.
        ''' </summary>
        Public Function DeleteOrder(ID As Integer, User As String) As General.General_Response
            Dim myDeleteResponse As General.General_Response
            Dim myRegistration As New General.Registration(mydb)


            Try


                Dim myResponse As General.General_Response = myRegistration.ValidateRight(User, "frmWerkstattauftrag")

                If myResponse.IsSuccessful Then

                    Dim myCheckPositions As OleDb.OleDbDataReader
                    ' Any row in abfr_wadetunion for this order counts as a position and blocks
                    ' the whole delete.
                    myCheckPositions = mydb.FillSqlDataReader("SELECT * FROM abfr_wadetunion WHERE WAID=" & ID)

                    If myCheckPositions.HasRows = True Then
                        myDeleteResponse.IsSuccessful = False
                        myDeleteResponse.Message = "Order not deleted - Positions present"
                        myDeleteResponse.MessageID = 617
                        ' Leaves the Try before any DELETE runs, so nothing is removed and 617 is
                        ' returned.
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


                    If myResponse.IsSuccessful Then
                        myDeleteResponse.IsSuccessful = True
                        myDeleteResponse.Message = "Order successfully deleted"
                        ' 612 is the success ID; on failure the database's message and ID are
                        ' passed through.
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
                ' SQL errors return -2, all other exceptions return -1.
                myDeleteResponse.MessageID = -2
            Catch ex As Exception
                myDeleteResponse.IsSuccessful = False
                myDeleteResponse.Message = ex.Message
                myDeleteResponse.MessageID = -1

            End Try

            Return myDeleteResponse

        End Function

        ''' <summary>
        ''' Web service wrapper. It checks the "frmWerkstattauftrag" permission with password and
        ''' device, then calls the instance DeleteOrder, which checks the same right again.
        ''' </summary>
        Public Shared Function DeleteOrder(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim myDeleteResponse As General.General_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myValidationResponse As General.General_Response
            Dim myorders As New Orders(mydb)
            Try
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
                mydb.Dispose()
            End Try
            Return myDeleteResponse
        End Function
    End Class

End Class
