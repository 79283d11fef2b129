' Updates, deletes and lists the documents attached to workshop orders, which are kept in
' WerkstattauftragDokumente and joined to Personal for the staff name. Each operation comes in two
' forms. The instance method checks the user's right with ValidateRight and then works on the
' instance's own database. The Shared method is the web-service entry: it opens a Database from a
' connection string, checks ValidateWebservicePermission with password and device, and then
' delegates to a new Orders built on that same connection, which it disposes afterwards. Replies
' carry IsSuccessful, Message and MessageID. Element 0 of a listing is always a status header.
Imports quadelio.General

Imports Microsoft.Data.SqlClient
Imports System.Data.OleDb

Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class WorkshopERP

    Partial Public Class Orders

#Region "Order Documents"

        Public Function UpdateOrderDocument(ByVal ID As Integer,
                                            ByVal Bezeichnung As String,
                                            ByVal PersonalID As Integer,
                                            ByVal Datum As DateTime,
                                            ByVal User As String) As General_Response
            Dim sSql As String
            Dim myReg As Registration
            Dim myResponse As General_Response

            myReg = New Registration(mydb)

            Try
                ' A denied right is answered with the validation response's own IsSuccessful,
                ' Message and MessageID, and the table is not touched.
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' Datum and Now() are written in the ISO 8601 form ("s"), whatever the culture.
                    ' Replace doubles single quotes, so a value such as Rad's is stored as written
                    ' instead of ending the literal.
                    sSql = "UPDATE WerkstattauftragDokumente" &
                        " SET Bezeichnung='" & Replace(Bezeichnung, "'", "''") & "'" &
                        ", PersonalID='" & PersonalID & " '" &
                        ", Datum=" & If(Datum = Nothing, "NULL", "'" & Datum.ToString("s") & "'") &
                        ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "'" &
                        ", LetzterZugriff_Datum='" & Now().ToString("s") & "'" &
                        " WHERE ID=" & ID

                    ' For a DateTime, Nothing equals DateTime.MinValue, so a Datum left at its
                    ' default is written as NULL rather than as year 1. ID and PersonalID are
                    ' Integers, so they add only digits to the statement. An unsuccessful
                    ' ExecuteSQL reply is forwarded unchanged, and only success is replaced by the
                    ' fixed text and code 611.
                    myResponse = mydb.ExecuteSQL(sSql)
                    If myResponse.IsSuccessful Then
                        'success
                        UpdateOrderDocument.IsSuccessful = True
                        UpdateOrderDocument.Message = "Order successfully updated"
                        UpdateOrderDocument.MessageID = 611
                    Else
                        UpdateOrderDocument.IsSuccessful = myResponse.IsSuccessful
                        UpdateOrderDocument.Message = myResponse.Message
                        UpdateOrderDocument.MessageID = myResponse.MessageID
                    End If

                Else
                    UpdateOrderDocument.IsSuccessful = myResponse.IsSuccessful
                    UpdateOrderDocument.Message = myResponse.Message
                    UpdateOrderDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                ' A SqlException maps to MessageID -2 and any other exception maps to -1. Every
                ' instance method in both files uses this split, while the Shared entries use -1
                ' only.
                UpdateOrderDocument.IsSuccessful = False
                UpdateOrderDocument.Message = ex.Message
                UpdateOrderDocument.MessageID = -2
            Catch ex As Exception
                UpdateOrderDocument.IsSuccessful = False
                UpdateOrderDocument.Message = ex.Message
                UpdateOrderDocument.MessageID = -1
            End Try

        End Function

        ''' <summary>
        ''' Both checks must pass before the row changes: ValidateWebservicePermission here, then
        ''' ValidateRight again inside the instance method on the same connection. Finally runs
        ''' after Return has taken the delegated reply, so connDB is disposed on every path that
        ''' reaches the Try.
        ''' </summary>
        Public Shared Function UpdateOrderDocument(ByVal ConnectionString As String,
                                                   ByVal ID As Integer,
                                                   ByVal Bezeichnung As String,
                                                   ByVal PersonalID As Integer,
                                                   ByVal Datum As DateTime,
                                                   ByVal User As String,
                                                   ByVal Password As String,
                                                   ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myOrders As WorkshopERP.Orders

            ' These three objects are created before the Try. A failure while building them
            ' therefore propagates to the caller instead of becoming a -1 reply, and no Dispose
            ' runs for it.
            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myOrders.UpdateOrderDocument(ID, Bezeichnung, PersonalID, Datum, User)
                Else
                    ' Assigning to the function name sets the value that End Function returns when
                    ' no explicit Return is reached.
                    UpdateOrderDocument.IsSuccessful = myResponse.IsSuccessful
                    UpdateOrderDocument.Message = myResponse.Message
                    UpdateOrderDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                UpdateOrderDocument.IsSuccessful = False
                UpdateOrderDocument.Message = ex.Message
                UpdateOrderDocument.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Removes one document row by its own ID after the "frmWAErfassen" check. Only the
        ''' database row is deleted here, and the file at its Pfad is left as it is.
        ''' </summary>
        Public Function DeleteOrderDocument(ByVal ID As Integer,
                                            ByVal User As String) As General_Response
            Dim sSql As String
            Dim myReg As Registration
            Dim myResponse As General_Response

            myReg = New Registration(mydb)

            Try
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' Str puts a leading space before a non-negative number, so Str(42) gives "
                    ' 42". That space is harmless inside the WHERE clause, and a negative ID keeps
                    ' its minus sign.
                    sSql = "DELETE FROM WerkstattauftragDokumente WHERE ID=" & Str(ID)
                    myResponse = mydb.ExecuteSQL(sSql)
                    If myResponse.IsSuccessful Then
                        'success
                        DeleteOrderDocument.IsSuccessful = True
                        DeleteOrderDocument.Message = "Order successfully deleted"
                        DeleteOrderDocument.MessageID = 612
                    Else
                        DeleteOrderDocument.IsSuccessful = myResponse.IsSuccessful
                        DeleteOrderDocument.Message = myResponse.Message
                        DeleteOrderDocument.MessageID = myResponse.MessageID
                    End If

                Else
                    DeleteOrderDocument.IsSuccessful = myResponse.IsSuccessful
                    DeleteOrderDocument.Message = myResponse.Message
                    DeleteOrderDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                DeleteOrderDocument.IsSuccessful = False
                DeleteOrderDocument.Message = ex.Message
                DeleteOrderDocument.MessageID = -2
            Catch ex As Exception
                DeleteOrderDocument.IsSuccessful = False
                DeleteOrderDocument.Message = ex.Message
                DeleteOrderDocument.MessageID = -1
            End Try

        End Function

        ''' <summary>
        ''' The same pattern as the Shared update: a web-service permission check on a fresh
        ''' connection, delegation to an Orders on that connection, and disposal in Finally.
        ''' </summary>
        Public Shared Function DeleteOrderDocument(ByVal ConnectionString As String,
                                                   ByVal ID As Integer,
                                                   ByVal User As String,
                                                   ByVal Password As String,
                                                   ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myOrders As Orders


            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myOrders.DeleteOrderDocument(ID, User)
                Else
                    DeleteOrderDocument.IsSuccessful = myResponse.IsSuccessful
                    DeleteOrderDocument.Message = myResponse.Message
                    DeleteOrderDocument.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                DeleteOrderDocument.IsSuccessful = False
                DeleteOrderDocument.Message = ex.Message
                DeleteOrderDocument.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Returns an array in which element 0 reports the overall outcome and any further elements
        ''' describe one document each, including a thumbnail and optionally the whole file as
        ''' base64. Empty, denied and failing calls still return a one-element array, so callers
        ''' read element 0 before anything else.
        ''' </summary>
        Public Function GetOrderDocuments(ByVal ID As Integer,
                                          ByVal WAID As Integer,
                                          ByVal NoBase64Stream As Boolean,
                                          ByVal User As String) As Files.Base64File_Response()
            Dim myReg As Registration
            Dim myResponse As General_Response
            Dim myFiles As General.Files
            Dim sSql As String

            myReg = New Registration(mydb)
            myFiles = New General.Files

            Try

                ' When WAID > 0, every document of that order is listed and ID is ignored;
                ' otherwise a single document is selected by ID. For example, WAID=7 with ID=3
                ' filters on order 7, while WAID=0 with ID=3 returns at most document 3. The LEFT
                ' OUTER JOIN keeps documents whose PersonalID matches no Personal row, and their
                ' FahrerName is DBNull, which ToString turns into "".
                If WAID > 0 Then
                    sSql = "SELECT WerkstattauftragDokumente.*, Personal.FahrerName FROM WerkstattauftragDokumente LEFT OUTER JOIN Personal ON WerkstattauftragDokumente.PersonalID = Personal.ID WHERE WerkstattauftragDokumente.WAID=" & Str(WAID)
                Else
                    sSql = "SELECT WerkstattauftragDokumente.*, Personal.FahrerName FROM WerkstattauftragDokumente LEFT OUTER JOIN Personal ON WerkstattauftragDokumente.PersonalID = Personal.ID WHERE WerkstattauftragDokumente.ID=" & Str(ID)
                End If

                ' The query text is built before the check but runs only once it passes. Listing
                ' requires "frmWerkstattauftrag", not the "frmWAErfassen" right that update and
                ' delete use.
                myResponse = myReg.ValidateRight(User, "frmWerkstattauftrag")
                If myResponse.IsSuccessful Then

                    Dim myDT As DataTable

                    myDT = mydb.FillDataTable(sSql)
                    If myDT.Rows.Count > 0 Then
                        Dim i As Integer
                        ' Dim myList(n) sets the upper bound, giving n+1 elements. Element 0 is
                        ' the header, and element i is filled from table row i-1. For example, 3
                        ' rows give 4 elements, and myList(2) comes from row 1.
                        Dim myList(myDT.Rows.Count) As General.Files.Base64File_Response
                        myList(0).IsSuccessful = True
                        myList(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myList(0).MessageID = 613
                        myList(0).Bezeichnung = ""
                        myList(0).Pfad = ""
                        myList(0).PersonalName = ""
                        myList(0).Thumbnail = ""
                        myList(0).Base64Stream = ""
                        For i = 1 To myDT.Rows.Count
                            myList(i).IsSuccessful = True
                            myList(i).Message = "List successful - Row:" & Str(i)
                            myList(i).MessageID = 613
                            ' Index is the 1-based position in the reply, while Identity is the
                            ' document's database ID. The Message uses Str, so row 2 reads "List
                            ' successful - Row: 2".
                            myList(i).Index = i
                            myList(i).Identity = myDT.Rows(i - 1)("ID")
                            myList(i).Bezeichnung = myDT.Rows(i - 1)("Bezeichnung").ToString
                            myList(i).Pfad = myDT.Rows(i - 1)("Pfad").ToString
                            myList(i).PersonalID = myDT.Rows(i - 1)("PersonalID")
                            myList(i).PersonalName = myDT.Rows(i - 1)("FahrerName").ToString
                            ' A NULL Datum is skipped, so that element keeps its default date
                            ' value.
                            If Not IsDBNull(myDT.Rows(i - 1)("Datum")) Then
                                myList(i).Datum = myDT.Rows(i - 1)("Datum")
                            End If

                            ' A thumbnail is read from Pfad for every row. The full file is read
                            ' and encoded only when NoBase64Stream is False, and otherwise
                            ' Base64Stream is "", which keeps large listings small.
                            myList(i).Thumbnail = myFiles.ThumbnailFromFileToBase64Stream(myDT.Rows(i - 1)("Pfad").ToString)

                            If Not NoBase64Stream Then
                                myList(i).Base64Stream = myFiles.ReadFromFileToBase64Stream(myDT.Rows(i - 1)("Pfad").ToString)
                            Else
                                myList(i).Base64Stream = ""
                            End If

                        Next i
                        GetOrderDocuments = myList
                    Else
                        ' With no matching rows the reply is a lone header with code 614, never an
                        ' empty array.
                        Dim myList(0) As General.Files.Base64File_Response
                        myList(0).IsSuccessful = True
                        myList(0).Message = "List successful - No records"
                        myList(0).MessageID = 614
                        myList(0).Bezeichnung = ""
                        myList(0).Pfad = ""
                        myList(0).PersonalName = ""
                        myList(0).Thumbnail = ""
                        myList(0).Base64Stream = ""
                        GetOrderDocuments = myList
                    End If

                Else
                    Dim myList(0) As General.Files.Base64File_Response
                    myList(0).IsSuccessful = myResponse.IsSuccessful
                    myList(0).Message = myResponse.Message
                    myList(0).MessageID = myResponse.MessageID
                    myList(0).Bezeichnung = ""
                    myList(0).Pfad = ""
                    myList(0).PersonalName = ""
                    myList(0).Thumbnail = ""
                    myList(0).Base64Stream = ""
                    GetOrderDocuments = myList
                End If

            Catch ex As SqlException
                ' Exception replies take the same one-element shape as the empty and denied cases,
                ' with blank text fields.
                Dim myList(0) As General.Files.Base64File_Response
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -2
                myList(0).Bezeichnung = ""
                myList(0).Pfad = ""
                myList(0).PersonalName = ""
                myList(0).Thumbnail = ""
                myList(0).Base64Stream = ""
                GetOrderDocuments = myList
            Catch ex As Exception
                Dim myList(0) As General.Files.Base64File_Response
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -1
                myList(0).Bezeichnung = ""
                myList(0).Pfad = ""
                myList(0).PersonalName = ""
                myList(0).Thumbnail = ""
                myList(0).Base64Stream = ""
                GetOrderDocuments = myList
            End Try


        End Function

        ''' <summary>
        ''' The pre-allocated one-element myList is used only for denial and exceptions. On success,
        ''' the instance method's array is returned as it is, with connDB disposed after it has been
        ''' built.
        ''' </summary>
        Public Shared Function GetOrderDocuments(ByVal ConnectionString As String,
                                                 ByVal ID As Integer,
                                                 ByVal WAID As Integer,
                                                 ByVal NoBase64Stream As Boolean,
                                                 ByVal User As String,
                                                 ByVal Password As String,
                                                 ByVal DeviceID As String) As Files.Base64File_Response()
            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myOrders As Orders

            Dim myList(0) As General.Files.Base64File_Response

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myOrders.GetOrderDocuments(ID, WAID, NoBase64Stream, User)
                Else
                    myList(0).IsSuccessful = myResponse.IsSuccessful
                    myList(0).Message = myResponse.Message
                    myList(0).MessageID = myResponse.MessageID
                    myList(0).Bezeichnung = ""
                    myList(0).Pfad = ""
                    myList(0).PersonalName = ""
                    myList(0).Thumbnail = ""
                    myList(0).Base64Stream = ""
                    Return myList
                End If
            Catch ex As Exception
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -1
                myList(0).Bezeichnung = ""
                myList(0).Pfad = ""
                myList(0).PersonalName = ""
                myList(0).Thumbnail = ""
                myList(0).Base64Stream = ""
                Return myList
            Finally
                connDB.Dispose()
            End Try

        End Function

#End Region

    End Class

End Class
