Imports quadelio.General

Imports Microsoft.Data.SqlClient
Imports System.Data.OleDb

Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class WorkshopERP

    Partial Public Class Orders

#Region "Order Documents"

        ''' <summary>
        ''' Updates the name, staff member and date of one document and stamps the last-access user
        ''' and time. Returns MessageID 611 on success, -2 on SqlException and -1 on other errors.
        ''' Otherwise it passes on the result of the rights check or the database.
        ''' </summary>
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
        ''' For remote callers. It checks user, password and DeviceID first, then calls the instance
        ''' method, which checks the right again. Every exception here maps to -1. The Finally
        ''' disposes connDB even after Return.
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

            Dim myo As WorkshopERP.Orders

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myo = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myo.UpdateOrderDocument(ID, Bezeichnung, PersonalID, Datum, User)
                Else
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
        ''' Deletes one document row by ID. Returns MessageID 612 on success, -2 on SqlException and
        ''' -1 on other errors.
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

                    ' Str puts a leading space before non-negative numbers, which SQL ignores.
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
        ''' For remote callers. It checks user, password and DeviceID before the instance delete
        ''' runs, and connDB is disposed on every path.
        ''' </summary>
        Public Shared Function DeleteOrderDocument(ByVal ConnectionString As String,
                                                   ByVal ID As Integer,
                                                   ByVal User As String,
                                                   ByVal Password As String,
                                                   ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim mye As Orders


            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            mye = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return mye.DeleteOrderDocument(ID, User)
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
        ''' Lists either all documents of an order or a single document, with thumbnail and
        ''' optionally the file content as Base64. The result is always an array whose entry 0
        ''' carries the status.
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

                ' A WAID above 0 lists every document of that order and ignores ID. Otherwise a
                ' single document is looked up by ID.
                If WAID > 0 Then
                    sSql = "SELECT WerkstattauftragDokumente.*, Personal.FahrerName FROM WerkstattauftragDokumente LEFT OUTER JOIN Personal ON WerkstattauftragDokumente.PersonalID = Personal.ID WHERE WerkstattauftragDokumente.WAID=" & Str(WAID)
                Else
                    sSql = "SELECT WerkstattauftragDokumente.*, Personal.FahrerName FROM WerkstattauftragDokumente LEFT OUTER JOIN Personal ON WerkstattauftragDokumente.PersonalID = Personal.ID WHERE WerkstattauftragDokumente.ID=" & Str(ID)
                End If

                ' Listing needs the right frmWerkstattauftrag, while editing and deleting
                ' documents and all item position methods need frmWAErfassen. The query text is
                ' built before this check but only run after it passes.
                myResponse = myReg.ValidateRight(User, "frmWerkstattauftrag")
                If myResponse.IsSuccessful Then

                    Dim myDT As DataTable

                    myDT = mydb.FillDataTable(sSql)
                    If myDT.Rows.Count > 0 Then
                        Dim i As Integer
                        ' The upper bound is Rows.Count, so the array holds Rows.Count + 1
                        ' entries. Entry 0 is a summary header with no document data, and the
                        ' documents sit at 1 to Rows.Count. With 3 rows the array has 4 entries,
                        ' and callers must skip entry 0.
                        Dim myList(myDT.Rows.Count) As General.Files.Base64File_Response
                        myList(0).IsSuccessful = True
                        ' Str adds a leading space, giving for example "Rows: 3".
                        myList(0).Message = "List successful - Rows:" & Str(myDT.Rows.Count)
                        myList(0).MessageID = 613
                        myList(0).Bezeichnung = ""
                        myList(0).Pfad = ""
                        myList(0).PersonalName = ""
                        myList(0).Thumbnail = ""
                        myList(0).Base64Stream = ""
                        ' Array index i maps to table row i - 1 because entry 0 holds the header.
                        For i = 1 To myDT.Rows.Count
                            myList(i).IsSuccessful = True
                            myList(i).Message = "List successful - Row:" & Str(i)
                            myList(i).MessageID = 613
                            myList(i).Index = i
                            myList(i).Identity = myDT.Rows(i - 1)("ID")
                            myList(i).Bezeichnung = myDT.Rows(i - 1)("Bezeichnung").ToString
                            myList(i).Pfad = myDT.Rows(i - 1)("Pfad").ToString
                            myList(i).PersonalID = myDT.Rows(i - 1)("PersonalID")
                            ' FahrerName comes from a LEFT OUTER JOIN, so it is DBNull when no
                            ' Personal row matches, and ToString turns that into an empty string.
                            myList(i).PersonalName = myDT.Rows(i - 1)("FahrerName").ToString
                            ' Datum is left at its default when the column is NULL.
                            If Not IsDBNull(myDT.Rows(i - 1)("Datum")) Then
                                myList(i).Datum = myDT.Rows(i - 1)("Datum")
                            End If

                            ' The thumbnail is always built from Pfad. Only the full content is
                            ' skipped when NoBase64Stream is True.
                            myList(i).Thumbnail = myFiles.ThumbnailFromFileToBase64Stream(myDT.Rows(i - 1)("Pfad").ToString)

                            If Not NoBase64Stream Then
                                myList(i).Base64Stream = myFiles.ReadFromFileToBase64Stream(myDT.Rows(i - 1)("Pfad").ToString)
                            Else
                                myList(i).Base64Stream = ""
                            End If

                        Next i
                        GetOrderDocuments = myList
                    Else
                        ' An empty result still returns one entry, with MessageID 614 instead of
                        ' 613, so callers can tell an empty order from a failed call.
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
        ''' For remote callers. On refusal or error it returns a single-entry array shaped like the
        ''' instance method's, so callers read entry 0 in every case.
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

            Dim mye As Orders

            ' Prepared up front so both failure paths can fill and return it without another
            ' declaration.
            Dim myList(0) As General.Files.Base64File_Response

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            mye = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If myResponse.IsSuccessful Then
                    Return mye.GetOrderDocuments(ID, WAID, NoBase64Stream, User)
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
#Region "Position"

        ''' <summary>
        ''' Adds an item to an order and, for stocked items, records a stock movement. Identity
        ''' returns the new position ID. MessageIDs are 620 on success, 623 when stock is too low,
        ''' -2 on SqlException and -1 otherwise.
        ''' </summary>
        Public Function CreateOrderItemPosition(ByVal WAID As Integer,
                                                ByVal ArtikelID As Integer,
                                                ByVal Menge As Double,
                                                ByVal EPreis As Double,
                                                ByVal Lagerstelle As String,
                                                ByVal User As String) As Database.Insert_Response

            Dim myReg As Registration
            Dim myResponse As General_Response
            Dim myIResponse As Database.Insert_Response
            Dim mywa As WorkshopERP.Warehouse
            Dim myi As WorkshopERP.Items
            Dim sSql As String
            Dim myDR As OleDbDataReader

            myReg = New Registration(mydb)
            mywa = New WorkshopERP.Warehouse(mydb)
            myi = New WorkshopERP.Items(mydb)

            Try
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' The stock left after taking Menge must be zero or more, unless the item
                    ' keeps no stock. With 5 on hand, Menge 3 passes (5 - 3 = 2) and Menge 6 fails
                    ' (-1) with MessageID 623. Or does not short-circuit, so both checks run every
                    ' time.
                    If mywa.GetItemStock(ArtikelID, Lagerstelle) - Menge >= 0 Or myi.CheckNoStockItem(ArtikelID) Then

                        ' Converting a Double to text uses the current culture, which may write a
                        ' comma as the decimal separator. Replace turns it into a point for SQL,
                        ' so 2,5 becomes 2.5. Gesamtpreis is computed here as Menge * EPreis, for
                        ' example 2.5 * 4 = 10.
                        sSql = "INSERT INTO WerkstattauftragPositionen" _
                            & " (WAID, ArtikelID, Menge, [E-Preis], Gesamtpreis, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES" _
                            & " ('" & WAID &
                            "', '" & ArtikelID &
                            "', '" & Replace(Menge, ",", ".") &
                            "', '" & Replace(EPreis, ",", ".") &
                            "', '" & Replace(Menge * EPreis, ",", ".") &
                            "', '" & Replace(User, "'", "''") &
                            "', '" & Now().ToString("s") &
                            "')"

                        ' For items that keep stock, a successful position insert is followed
                        ' by the movement insert, whose result the success check below reports.
                        myResponse = mydb.ExecuteSQL(sSql)

                        ' @@IDENTITY returns the last identity value produced on the connection.
                        ' This read must therefore come directly after the position insert and
                        ' before any further insert that generates an identity value. Such an
                        ' insert would replace the value, and the movement would be linked to the
                        ' wrong ID.
                        myDR = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                        myDR.Read()
                        If myResponse.IsSuccessful Then CreateOrderItemPosition.Identity = myDR("ID")
                        myDR.Close()

                        ' Movement rows are written only for items that keep stock. WAPosID
                        ' carries the new position ID, and the update and delete of a position
                        ' find the movement through it together with MR=0 AND BW=0.
                        If myResponse.IsSuccessful AndAlso Not myi.CheckNoStockItem(ArtikelID) Then
                            'new automatic movement
                            sSql = "INSERT INTO Lagerbewegungen" _
                                & " (Bewegart, ArtikelID, WAID, WAPosID, Menge, [E-Preis], Lagerstelle, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES" _
                                & " ('" & 3 &
                                "', '" & ArtikelID &
                                "', '" & WAID &
                                "', '" & CreateOrderItemPosition.Identity &
                                "', '" & Replace(Menge, ",", ".") &
                                "', '" & Replace(EPreis, ",", ".") &
                                "', '" & Replace(Lagerstelle, "'", "''") &
                                "', '" & Now().ToString("s") &
                                "', '" & Replace(User, "'", "''") &
                                "', '" & Now().ToString("s") &
                                "')"

                            myResponse = mydb.ExecuteSQL(sSql)
                        End If

                        If myResponse.IsSuccessful Then
                            'success
                            CreateOrderItemPosition.IsSuccessful = True
                            CreateOrderItemPosition.Message = "Order Item Position successfully created"
                            CreateOrderItemPosition.MessageID = 620
                        Else
                            CreateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                            CreateOrderItemPosition.Message = myResponse.Message
                            CreateOrderItemPosition.MessageID = myResponse.MessageID
                        End If

                    Else
                        CreateOrderItemPosition.IsSuccessful = False
                        CreateOrderItemPosition.Message = "Order Item Position has no stock"
                        CreateOrderItemPosition.MessageID = 623
                    End If

                Else
                    CreateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    CreateOrderItemPosition.Message = myResponse.Message
                    CreateOrderItemPosition.MessageID = myResponse.MessageID
                End If

            Catch ex As SqlException
                CreateOrderItemPosition.IsSuccessful = False
                CreateOrderItemPosition.Message = ex.Message
                CreateOrderItemPosition.MessageID = -2
            Catch ex As Exception
                CreateOrderItemPosition.IsSuccessful = False
                CreateOrderItemPosition.Message = ex.Message
                CreateOrderItemPosition.MessageID = -1
            End Try


        End Function

        ''' <summary>
        ''' For remote callers. It validates user, password and DeviceID, then the instance method
        ''' checks the right and the stock.
        ''' </summary>
        Public Shared Function CreateOrderItemPosition(ByVal ConnectionString As String,
                                                       ByVal WAID As Integer,
                                                       ByVal ArtikelID As Integer,
                                                       ByVal Menge As Double,
                                                       ByVal EPreis As Double,
                                                       ByVal Lagerstelle As String,
                                                       ByVal User As String,
                                                       ByVal Password As String,
                                                       ByVal DeviceID As String) As Database.Insert_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myo As WorkshopERP.Orders

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myo = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myo.CreateOrderItemPosition(WAID, ArtikelID, Menge, EPreis, Lagerstelle, User)
                Else
                    CreateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    CreateOrderItemPosition.Message = myResponse.Message
                    CreateOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                CreateOrderItemPosition.IsSuccessful = False
                CreateOrderItemPosition.Message = ex.Message
                CreateOrderItemPosition.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Changes article, quantity, price and location of a position and of its stock movement.
        ''' MessageIDs are 621 on success, 623 when stock is too low, -2 on SqlException and -1
        ''' otherwise.
        ''' </summary>
        Public Function UpdateOrderItemPosition(ByVal ID As Integer,
                                                ByVal ArtikelID As Integer,
                                                ByVal Menge As Double,
                                                ByVal EPreis As Double,
                                                ByVal Lagerstelle As String,
                                                ByVal User As String) As General_Response

            Dim myReg As Registration
            Dim mywa As WorkshopERP.Warehouse
            Dim myi As WorkshopERP.Items
            Dim myResponse As General_Response
            Dim sSql As String
            Dim myDR As OleDbDataReader
            Dim myPrevQty As Double

            myReg = New Registration(mydb)
            mywa = New WorkshopERP.Warehouse(mydb)
            myi = New WorkshopERP.Items(mydb)
            Try
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' Only the first matching movement is read. When none exists, as for items
                    ' without stock, myPrevQty stays 0 and the check below uses current stock
                    ' alone.
                    sSql = "SELECT * FROM Lagerbewegungen WHERE MR=0 AND BW=0 AND WAPosID=" & Str(ID)
                    myDR = mydb.FillSqlDataReader(sSql)
                    If myDR.HasRows Then
                        myDR.Read()
                        ' The old quantity counts as available again only when article and
                        ' location are unchanged, since it was taken from that article's stock
                        ' there. With 2 on hand, an old Menge of 3 and a new Menge of 5 at the same
                        ' location, the check passes (2 + 3 >= 5). At another location, or for
                        ' another article, it needs 5 there.
                        If Lagerstelle = myDR("Lagerstelle") AndAlso ArtikelID = myDR("ArtikelID") Then
                            myPrevQty = myDR("Menge")
                        Else
                            myPrevQty = 0
                        End If
                    End If
                    myDR.Close()

                    ' Same rule as on create, with the position's own earlier quantity added back.
                    ' A no-stock item always passes.
                    If mywa.GetItemStock(ArtikelID, Lagerstelle) + myPrevQty >= Menge Or myi.CheckNoStockItem(ArtikelID) Then

                        sSql = "UPDATE WerkstattauftragPositionen" _
                        & " SET ArtikelID='" & ArtikelID & "'" _
                        & ", Menge='" & Replace(Menge, ",", ".") & " '" _
                        & ", [E-Preis]='" & Replace(EPreis, ",", ".") & "'" _
                        & ", Gesamtpreis='" & Replace(Menge * EPreis, ",", ".") & "'" _
                        & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "'" _
                        & ", LetzterZugriff_Datum='" & Now().ToString("s") & "'" _
                        & " WHERE ID=" & ID

                        myResponse = mydb.ExecuteSQL(sSql)

                        ' This is checked against the new ArtikelID, so the movement is updated
                        ' only when the position update succeeded and the article now on the
                        ' position keeps stock.
                        If myResponse.IsSuccessful AndAlso Not myi.CheckNoStockItem(ArtikelID) Then

                            ' The movement's Datum is not changed here; only quantity, price,
                            ' article, location and the last-access fields are.
                            sSql = "UPDATE Lagerbewegungen" _
                                & " SET ArtikelID='" & ArtikelID & "'" _
                                & ", Menge='" & Replace(Menge, ",", ".") & " '" _
                                & ", [E-Preis]='" & Replace(EPreis, ",", ".") & "'" _
                                & ", Lagerstelle='" & Replace(Lagerstelle, "'", "''") & "'" _
                                & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "'" _
                                & ", LetzterZugriff_Datum='" & Now().ToString("s") & "'" _
                                & " WHERE MR=0 AND BW=0 AND WAPosID=" & ID

                            myResponse = mydb.ExecuteSQL(sSql)

                        End If


                        If myResponse.IsSuccessful Then
                            'success
                            UpdateOrderItemPosition.IsSuccessful = True
                            UpdateOrderItemPosition.Message = "Order Item Position successfully updated"
                            UpdateOrderItemPosition.MessageID = 621
                        Else
                            UpdateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                            UpdateOrderItemPosition.Message = myResponse.Message
                            UpdateOrderItemPosition.MessageID = myResponse.MessageID
                        End If
                    Else
                        UpdateOrderItemPosition.IsSuccessful = False
                        UpdateOrderItemPosition.Message = "Order Item Position has no stock"
                        UpdateOrderItemPosition.MessageID = 623
                    End If
                Else
                    UpdateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    UpdateOrderItemPosition.Message = myResponse.Message
                    UpdateOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                UpdateOrderItemPosition.IsSuccessful = False
                UpdateOrderItemPosition.Message = ex.Message
                UpdateOrderItemPosition.MessageID = -2
            Catch ex As Exception
                UpdateOrderItemPosition.IsSuccessful = False
                UpdateOrderItemPosition.Message = ex.Message
                UpdateOrderItemPosition.MessageID = -1
            End Try
        End Function

        ''' <summary>
        ''' For remote callers. It validates user, password and DeviceID before the instance update,
        ''' and connDB is disposed on every path.
        ''' </summary>
        Public Shared Function UpdateOrderItemPosition(ByVal ConnectionString As String,
                                                ByVal ID As Integer,
                                                ByVal ArtikelID As Integer,
                                                ByVal Menge As Double,
                                                ByVal EPreis As Double,
                                                ByVal Lagerstelle As String,
                                                ByVal User As String,
                                                ByVal Password As String,
                                                ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myo As WorkshopERP.Orders

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myo = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myo.UpdateOrderItemPosition(ID, ArtikelID, Menge, EPreis, Lagerstelle, User)
                Else
                    UpdateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    UpdateOrderItemPosition.Message = myResponse.Message
                    UpdateOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                UpdateOrderItemPosition.IsSuccessful = False
                UpdateOrderItemPosition.Message = ex.Message
                UpdateOrderItemPosition.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Removes a position together with its open stock movements. MessageIDs are 622 on
        ''' success, -2 on SqlException and -1 otherwise.
        ''' </summary>
        Public Function DeleteOrderItemPosition(ByVal ID As Integer,
                                                ByVal User As String) As General_Response
            Dim sSql As String
            Dim myReg As Registration
            Dim wae As WorkshopERP.Warehouse
            Dim myResponse As General_Response

            myReg = New Registration(mydb)
            wae = New WorkshopERP.Warehouse(mydb)

            Try
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' The position row is removed before its movement rows, which are removed
                    ' only when the position delete succeeded; the reported outcome is that of
                    ' the last delete run. Only movements with MR=0 AND BW=0 are removed, and
                    ' others remain.
                    sSql = "DELETE FROM WerkstattauftragPositionen WHERE ID=" & Str(ID)
                    myResponse = mydb.ExecuteSQL(sSql)


                    sSql = "DELETE FROM Lagerbewegungen WHERE MR=0 AND BW=0 AND WAPosID=" & Str(ID)
                    If myResponse.IsSuccessful Then myResponse = mydb.ExecuteSQL(sSql)

                    If myResponse.IsSuccessful Then
                        'success
                        DeleteOrderItemPosition.IsSuccessful = True
                        DeleteOrderItemPosition.Message = "Order Item Position successfully deleted"
                        DeleteOrderItemPosition.MessageID = 622
                    Else
                        DeleteOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                        DeleteOrderItemPosition.Message = myResponse.Message
                        DeleteOrderItemPosition.MessageID = myResponse.MessageID
                    End If

                Else
                    DeleteOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    DeleteOrderItemPosition.Message = myResponse.Message
                    DeleteOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                DeleteOrderItemPosition.IsSuccessful = False
                DeleteOrderItemPosition.Message = ex.Message
                DeleteOrderItemPosition.MessageID = -2
            Catch ex As Exception
                DeleteOrderItemPosition.IsSuccessful = False
                DeleteOrderItemPosition.Message = ex.Message
                DeleteOrderItemPosition.MessageID = -1
            End Try

        End Function

        ''' <summary>
        ''' For remote callers. It validates user, password and DeviceID before the instance delete,
        ''' and connDB is disposed on every path.
        ''' </summary>
        Public Shared Function DeleteOrderItemPosition(ByVal ConnectionString As String,
                                                       ByVal ID As Integer,
                                                       ByVal User As String,
                                                       ByVal Password As String,
                                                       ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myo As WorkshopERP.Orders


            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myo = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myo.DeleteOrderItemPosition(ID, User)
                Else
                    DeleteOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    DeleteOrderItemPosition.Message = myResponse.Message
                    DeleteOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                DeleteOrderItemPosition.IsSuccessful = False
                DeleteOrderItemPosition.Message = ex.Message
                DeleteOrderItemPosition.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

#End Region

    End Class

End Class
