' Creates, updates, deletes and lists the item lines and labour lines of a workshop order, and
' each operation first checks the user's rights. Every operation comes in two forms. An instance
' method works on the instance's mydb and calls ValidateRight for User. A Shared overload opens
' its own Database from a connection string, calls ValidateWebservicePermission with password and
' device, hands over to the instance method and disposes its Database. Item lines are tied to
' stock: a create or update checks GetItemStock unless CheckNoStockItem is true, and keeps a
' Lagerbewegungen row keyed by WAPosID in step with the position. Results carry IsSuccessful,
' Message and a numeric MessageID, and list calls return arrays whose element 0 reports the
' status.
Imports quadelio.General
Imports Microsoft.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Drawing.Image
Imports System.Drawing.Imaging

Partial Public Class WorkshopERP

    Partial Public Class Orders

#Region "Position"

        ''' <summary>
        ''' Adds an item line to order WAID and, for articles that keep stock, books a matching
        ''' movement at Lagerstelle. The steps run in order: rights check, stock check, position
        ''' insert, identity read, movement insert, then mapping of the last response into the
        ''' result. The result is built in the function's implicit return variable, and exceptions
        ''' from any step are caught rather than passed on. The two inserts are separate ExecuteSQL
        ''' calls, so a failing movement insert leaves the new position row in place.
        ''' </summary>
        Public Function CreateOrderItemPosition(ByVal WAID As Integer,
                                                ByVal ArtikelID As Integer,
                                                ByVal Menge As Double,
                                                ByVal EPreis As Double,
                                                ByVal Lagerstelle As String,
                                                ByVal User As String) As Database.Insert_Response

            Dim myReg As Registration
            Dim myResponse As General_Response
            Dim myWarehouse As WorkshopERP.Warehouse
            Dim myItems As WorkshopERP.Items
            Dim sSql As String
            Dim myDR As OleDbDataReader

            ' All three helpers are built on the instance's mydb, the same Database object that
            ' the inserts and the identity query below use.
            myReg = New Registration(mydb)
            myWarehouse = New WorkshopERP.Warehouse(mydb)
            myItems = New WorkshopERP.Items(mydb)

            Try
                ' The right is checked against "frmWAErfassen", the same string that the update,
                ' delete and labour-line writes use; the list reads check "frmWerkstattauftrag"
                ' instead.
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' VB's Or evaluates both operands, so GetItemStock and CheckNoStockItem are
                    ' both called every time. With 4 on hand and Menge 3 the difference is 1 and
                    ' the line is accepted, and Menge 4 (difference 0) is accepted too. With Menge
                    ' 5 the difference is -1, and only an article for which CheckNoStockItem is
                    ' true gets through.
                    If myWarehouse.GetItemStock(ArtikelID, Lagerstelle) - Menge >= 0 Or myItems.CheckNoStockItem(ArtikelID) Then

                        ' Menge and EPreis are Doubles handed straight to Replace, so they are
                        ' turned into strings in the current culture first, and a decimal comma is
                        ' then rewritten as a point. Gesamtpreis is computed here: Menge 3 times
                        ' EPreis 12.5 stores 37.5. E-Preis needs brackets because of the hyphen.
                        ' LetzterZugriff_Datum is Now in the culture-independent "s" form,
                        ' yyyy-MM-ddTHH:mm:ss.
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

                        ' The key of the new row is fetched with a separate SELECT @@IDENTITY on
                        ' mydb. The query runs and Read is called whether or not the insert
                        ' succeeded.
                        myDR = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                        myDR.Read()
                        ' The value is kept only after a successful insert. It becomes WAPosID on
                        ' the movement, which is how the update and delete below find the movement
                        ' for this line.
                        If myResponse.IsSuccessful Then CreateOrderItemPosition.Identity = myDR("ID")
                        myDR.Close()

                        ' CheckNoStockItem is asked again here. For an article where it is true,
                        ' no movement row is written, and the response checked below is still that
                        ' of the position insert.
                        If myResponse.IsSuccessful AndAlso Not myItems.CheckNoStockItem(ArtikelID) Then
                            'new automatic movement
                            sSql = "INSERT INTO Lagerbewegungen" _
                                & " (Bewegart, ArtikelID, WAID, WAPosID, Menge, [E-Preis], Lagerstelle, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES" _
                                & " ('" & Warehouse.LAGERABGANG &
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

                            ' The movement takes ArtikelID, WAID, Menge, EPreis and Lagerstelle
                            ' straight from the arguments, with the new position key as WAPosID
                            ' and Warehouse.LAGERABGANG as Bewegart. Datum and
                            ' LetzterZugriff_Datum both take Now, and no Gesamtpreis is written to
                            ' the movement.
                            myResponse = mydb.ExecuteSQL(sSql)
                        End If

                        ' MessageID 620 marks a created item line. On failure, the message and ID
                        ' of whichever ExecuteSQL ran last are passed through unchanged.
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
                        ' 623 is returned when the stock check fails, and nothing has been written
                        ' by then.
                        CreateOrderItemPosition.IsSuccessful = False
                        CreateOrderItemPosition.Message = "Order Item Position has no stock"
                        CreateOrderItemPosition.MessageID = 623
                    End If

                Else
                    ' A refused right hands back ValidateRight's own IsSuccessful, Message and
                    ' MessageID, and no SQL is run.
                    CreateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    CreateOrderItemPosition.Message = myResponse.Message
                    CreateOrderItemPosition.MessageID = myResponse.MessageID
                End If

            Catch ex As SqlException
                ' Exceptions from any step end here instead of reaching the caller: -2 marks a
                ' SqlException and -1 any other exception.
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
        ''' Web-service entry point for creating an item line. It checks
        ''' ValidateWebservicePermission with User, Password and DeviceID for "frmWAErfassen" and,
        ''' on success, hands over to the instance method. The instance method then checks
        ''' ValidateRight for the same user a second time. The Database created here belongs to this
        ''' call only.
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

            Dim myOrders As WorkshopERP.Orders

            ' connDB, myReg and myOrders are built before Try, so an exception while creating them
            ' reaches the caller instead of becoming a -1 response.
            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    ' Return inside Try still runs the Finally block, so connDB is disposed only
                    ' after the instance method has finished with it.
                    Return myOrders.CreateOrderItemPosition(WAID, ArtikelID, Menge, EPreis, Lagerstelle, User)
                Else
                    CreateOrderItemPosition.IsSuccessful = myResponse.IsSuccessful
                    CreateOrderItemPosition.Message = myResponse.Message
                    CreateOrderItemPosition.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                ' The instance method catches its own exceptions, so this catch reports failures
                ' of the permission check with MessageID -1.
                CreateOrderItemPosition.IsSuccessful = False
                CreateOrderItemPosition.Message = ex.Message
                CreateOrderItemPosition.MessageID = -1
            Finally
                connDB.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Changes an item line's article, quantity, price and location, and carries its stock
        ''' movement along. First the movement still linked to the line is read, to learn how much
        ''' stock the line already holds. The stock check then counts that amount as available, and
        ''' the position and the movement are updated in that order. Unlike create, no movement is
        ''' inserted here; only an existing one is rewritten.
        ''' </summary>
        Public Function UpdateOrderItemPosition(ByVal ID As Integer,
                                                ByVal ArtikelID As Integer,
                                                ByVal Menge As Double,
                                                ByVal EPreis As Double,
                                                ByVal Lagerstelle As String,
                                                ByVal User As String) As General_Response

            Dim myReg As Registration
            Dim myWarehouse As WorkshopERP.Warehouse
            Dim myItems As WorkshopERP.Items
            Dim myResponse As General_Response
            Dim sSql As String
            Dim myDR As OleDbDataReader
            Dim myPrevQty As Double

            myReg = New Registration(mydb)
            myWarehouse = New WorkshopERP.Warehouse(mydb)
            myItems = New WorkshopERP.Items(mydb)
            Try
                myResponse = myReg.ValidateRight(User, "frmWAErfassen")
                If myResponse.IsSuccessful Then

                    ' Str adds a leading space to a non-negative number, which the SQL ignores.
                    ' Only a movement with MR=0 AND BW=0 is considered, and if several match, the
                    ' first row returned is the one read.
                    sSql = "SELECT * FROM Lagerbewegungen WHERE MR=0 AND BW=0 AND WAPosID=" & Str(ID)
                    myDR = mydb.FillSqlDataReader(sSql)
                    ' With no matching movement, myPrevQty keeps its default of 0 and the full new
                    ' Menge must be on hand. This is the case, for example, for a line created for
                    ' an article where CheckNoStockItem is true.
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

                    ' Both operands of Or are evaluated, and both use the new ArtikelID and
                    ' Lagerstelle. A line switched to an article for which CheckNoStockItem is
                    ' true therefore passes whatever the stock.
                    If myWarehouse.GetItemStock(ArtikelID, Lagerstelle) + myPrevQty >= Menge Or myItems.CheckNoStockItem(ArtikelID) Then

                        ' WAID is not touched, so a line stays on its order. Gesamtpreis is
                        ' recomputed from the new values (Menge 4 times EPreis 2.5 gives 10), and
                        ' numbers go through the same culture conversion and comma replacement as
                        ' in create.
                        sSql = "UPDATE WerkstattauftragPositionen" _
                        & " SET ArtikelID='" & ArtikelID & "'" _
                        & ", Menge='" & Replace(Menge, ",", ".") & " '" _
                        & ", [E-Preis]='" & Replace(EPreis, ",", ".") & "'" _
                        & ", Gesamtpreis='" & Replace(Menge * EPreis, ",", ".") & "'" _
                        & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "'" _
                        & ", LetzterZugriff_Datum='" & Now().ToString("s") & "'" _
                        & " WHERE ID=" & ID

                        ' The position is written before the movement, so if the movement update
                        ' fails, the position already holds the new values and that failure is
                        ' what gets reported.
                        myResponse = mydb.ExecuteSQL(sSql)

                        ' This is checked against the new ArtikelID, so the movement is updated
                        ' only when the position update succeeded and the article now on the
                        ' position keeps stock.
                        If myResponse.IsSuccessful AndAlso Not myItems.CheckNoStockItem(ArtikelID) Then

                            sSql = "UPDATE Lagerbewegungen" _
                                & " SET ArtikelID='" & ArtikelID & "'" _
                                & ", Menge='" & Replace(Menge, ",", ".") & " '" _
                                & ", [E-Preis]='" & Replace(EPreis, ",", ".") & "'" _
                                & ", Lagerstelle='" & Replace(Lagerstelle, "'", "''") & "'" _
                                & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "'" _
                                & ", LetzterZugriff_Datum='" & Now().ToString("s") & "'" _
                                & " WHERE MR=0 AND BW=0 AND WAPosID=" & ID

                            ' Every movement with this WAPosID and MR=0 AND BW=0 is rewritten.
                            ' Bewegart, WAID and Datum keep their stored values, while
                            ' LetzterZugriff_Datum takes Now.
                            myResponse = mydb.ExecuteSQL(sSql)

                        End If


                        ' 621 marks an updated item line; otherwise the response of the last
                        ' ExecuteSQL run is returned.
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
                ' Reading Menge from the movement row into a Double throws on a DB null, and that
                ' lands in the -1 catch below; a SqlException gives -2.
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
        ''' Web-service entry point for updating an item line, in the same pattern as the create
        ''' overload: its own Database, ValidateWebservicePermission for "frmWAErfassen", a
        ''' hand-over to the instance method and disposal in Finally.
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

            Dim myOrders As WorkshopERP.Orders

            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myOrders.UpdateOrderItemPosition(ID, ArtikelID, Menge, EPreis, Lagerstelle, User)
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
        ''' Removes an item line and its open stock movement after a ValidateRight check for
        ''' "frmWAErfassen". No stock check is made.
        ''' </summary>
        Public Function DeleteOrderItemPosition(ByVal ID As Integer,
                                                ByVal User As String) As General_Response
            Dim sSql As String
            Dim myReg As Registration
            Dim myResponse As General_Response

            myReg = New Registration(mydb)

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

                    ' 622 marks a deleted item line; a failure passes through the message and ID
                    ' of the delete that failed.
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
        ''' Web-service entry point for deleting an item line, built like the other Shared
        ''' overloads. Password and DeviceID are checked here, and the instance method checks the
        ''' right again by user name alone.
        ''' </summary>
        Public Shared Function DeleteOrderItemPosition(ByVal ConnectionString As String,
                                                       ByVal ID As Integer,
                                                       ByVal User As String,
                                                       ByVal Password As String,
                                                       ByVal DeviceID As String) As General_Response

            Dim connDB As Database
            Dim myReg As Registration
            Dim myResponse As General_Response

            Dim myOrders As WorkshopERP.Orders


            connDB = New Database(ConnectionString)
            myReg = New Registration(connDB)

            myOrders = New Orders(connDB)

            Try
                myResponse = myReg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If myResponse.IsSuccessful Then
                    Return myOrders.DeleteOrderItemPosition(ID, User)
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


        ''' <summary>
        ''' Lists item lines from abfr_waposabrdetail, either all lines of order WAID or the single
        ''' line ID. The result is an array whose element 0 carries the overall status and whose
        ''' elements 1 to N carry one row each, so readers of the data skip element 0. For an empty
        ''' result, a refused right or an error, the array holds element 0 alone.
        ''' </summary>
        Public Function GetOrderItemPositions(ID As Integer, WAID As Integer, User As String) As OrderItemPosition_Response()
            Dim reg As New General.Registration(mydb)
            Dim res As General.General_Response
            Dim resp() As OrderItemPosition_Response
            Try
                Dim sql As String
                ' WAID takes precedence: any WAID above 0 ignores ID, and with WAID 0 or below the
                ' lookup is by ID.
                If WAID > 0 Then
                    sql = "SELECT * FROM abfr_waposabrdetail WHERE WAID=" & Str(WAID)
                Else
                    sql = "SELECT * FROm abfr_waposabrdetail WHERE ID=" & Str(ID)
                End If
                ' The query text is built before the rights check but runs only if the check
                ' passes. Reads are checked against "frmWerkstattauftrag", not the string the
                ' writes use.
                res = reg.ValidateRight(User, "frmWerkstattauftrag")
                If res.IsSuccessful Then
                    Dim dt As DataTable = mydb.FillDataTable(sql)
                    If dt.Rows.Count > 0 Then
                        ' ReDim takes the upper bound, so three rows give ReDim resp(3) and four
                        ' elements, 0 to 3: element 0 for the status and 1 to 3 for the rows.
                        ReDim resp(dt.Rows.Count)
                        ' The status element's string fields are set to empty strings so that none
                        ' is left as Nothing, while its numeric fields keep their defaults.
                        ' MessageID 613, with the row count in the message, marks a filled list.
                        resp(0).IsSuccessful = True
                        resp(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
                        resp(0).MessageID = 613
                        resp(0).ArtikelNr = ""
                        resp(0).Artikelbez = ""
                        resp(0).Mengeneinheit = ""
                        resp(0).Lagerstelle = ""
                        resp(0).freieArtikelNr = ""
                        resp(0).freieArtikelbez = ""
                        resp(0).freieArtikeleinheit = ""
                        resp(0).Bemerkung = ""
                        ' Array position i holds table row i - 1, and Index repeats i, so the
                        ' table's first row has Index 1.
                        For i As Integer = 1 To dt.Rows.Count
                            resp(i).IsSuccessful = True
                            resp(i).Message = "List successful - Row:" & Str(i)
                            resp(i).MessageID = 613
                            resp(i).Index = i
                            resp(i).PositionID = CInt(dt.Rows(i - 1)("ID"))
                            resp(i).WAID = CInt(dt.Rows(i - 1)("WAID"))
                            resp(i).ArtikelID = CInt(dt.Rows(i - 1)("ArtikelID"))
                            resp(i).ArtikelNr = dt.Rows(i - 1)("ArtikelNr").ToString()
                            resp(i).Artikelbez = dt.Rows(i - 1)("Artikelbez").ToString()
                            resp(i).Mengeneinheit = dt.Rows(i - 1)("Mengeneinheit").ToString()
                            resp(i).Lagerstelle = dt.Rows(i - 1)("Lagerstelle").ToString()
                            ' The freie fields are set to empty strings on every path in this
                            ' method, whatever the source row holds.
                            resp(i).freieArtikelNr = ""
                            resp(i).freieArtikelbez = ""
                            resp(i).freieArtikeleinheit = ""
                            ' CDbl or CInt on a DB null value throws. The -1 catch then discards
                            ' the rows filled so far and returns a single error element.
                            resp(i).Menge = CDbl(dt.Rows(i - 1)("Menge"))
                            resp(i).EPreis = CDbl(dt.Rows(i - 1)("E-Preis"))
                            resp(i).Gesamtpreis = CDbl(dt.Rows(i - 1)("Gesamtpreis"))
                            resp(i).Bemerkung = dt.Rows(i - 1)("Bemerkung").ToString()
                        Next
                    Else
                        ' No matching rows gives a single element with MessageID 614 that is still
                        ' marked successful. A failure also has length 1, so an empty list is told
                        ' apart from a failure by IsSuccessful.
                        ReDim resp(0)
                        resp(0).IsSuccessful = True
                        resp(0).Message = "List successful - No records"
                        resp(0).MessageID = 614
                        resp(0).ArtikelNr = ""
                        resp(0).Artikelbez = ""
                        resp(0).Mengeneinheit = ""
                        resp(0).Lagerstelle = ""
                        resp(0).freieArtikelNr = ""
                        resp(0).freieArtikelbez = ""
                        resp(0).freieArtikeleinheit = ""
                        resp(0).Bemerkung = ""
                    End If
                Else
                    ' Refused right: the single element carries ValidateRight's response.
                    ReDim resp(0)
                    resp(0).IsSuccessful = res.IsSuccessful
                    resp(0).Message = res.Message
                    resp(0).MessageID = res.MessageID
                    resp(0).ArtikelNr = ""
                    resp(0).Artikelbez = ""
                    resp(0).Mengeneinheit = ""
                    resp(0).Lagerstelle = ""
                    resp(0).freieArtikelNr = ""
                    resp(0).freieArtikelbez = ""
                    resp(0).freieArtikeleinheit = ""
                    resp(0).Bemerkung = ""
                End If
                Return resp
            Catch ex As SqlException
                ReDim resp(0)
                ' Errors replace any rows already filled with one element: -2 for a SqlException,
                ' -1 otherwise.
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -2
                resp(0).ArtikelNr = ""
                resp(0).Artikelbez = ""
                resp(0).Mengeneinheit = ""
                resp(0).Lagerstelle = ""
                resp(0).freieArtikelNr = ""
                resp(0).freieArtikelbez = ""
                resp(0).freieArtikeleinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            Catch ex As Exception
                ReDim resp(0)
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -1
                resp(0).ArtikelNr = ""
                resp(0).Artikelbez = ""
                resp(0).Mengeneinheit = ""
                resp(0).Lagerstelle = ""
                resp(0).freieArtikelNr = ""
                resp(0).freieArtikelbez = ""
                resp(0).freieArtikeleinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            End Try
        End Function

        ''' <summary>
        ''' Web-service entry point for listing item lines. It checks ValidateWebservicePermission
        ''' for "frmWerkstattauftrag" and returns the instance method's array as it is. On a refused
        ''' permission or an exception it builds a one-element error array itself. The Database it
        ''' creates is disposed in Finally, after the return value has been computed.
        ''' </summary>
        Public Shared Function GetOrderItemPositions(ConnectionString As String, ID As Integer, WAID As Integer, User As String, Password As String, DeviceID As String) As OrderItemPosition_Response()
            Dim db As New General.Database(ConnectionString)
            Dim reg As New General.Registration(db)
            Dim ord As New WorkshopERP.Orders(db)
            Dim res As General.General_Response
            Dim resp() As OrderItemPosition_Response
            Try
                res = reg.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If res.IsSuccessful Then
                    resp = ord.GetOrderItemPositions(ID, WAID, User)
                Else
                    ReDim resp(0)
                    resp(0).IsSuccessful = res.IsSuccessful
                    resp(0).Message = res.Message
                    resp(0).MessageID = res.MessageID
                    resp(0).ArtikelNr = ""
                    resp(0).Artikelbez = ""
                    resp(0).Mengeneinheit = ""
                    resp(0).Lagerstelle = ""
                    resp(0).freieArtikelNr = ""
                    resp(0).freieArtikelbez = ""
                    resp(0).freieArtikeleinheit = ""
                    resp(0).Bemerkung = ""
                End If
                Return resp
            Catch ex As Exception
                ReDim resp(0)
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -1
                resp(0).ArtikelNr = ""
                resp(0).Artikelbez = ""
                resp(0).Mengeneinheit = ""
                resp(0).Lagerstelle = ""
                resp(0).freieArtikelNr = ""
                resp(0).freieArtikelbez = ""
                resp(0).freieArtikeleinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            Finally
                db.Dispose()
            End Try
        End Function

        Public Function CreateOrderWorkPosition(WAID As Integer, PersonalID As Integer, Datum As Date, Menge As Double, EPreis As Double, User As String) As General.Database.Insert_Response
            Dim resp As General.Database.Insert_Response
            Dim reg As New General.Registration(mydb)
            Try
                Dim res As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                If res.IsSuccessful Then
                    ' CStr of a Double follows the current culture, so under a decimal-comma
                    ' culture 12.5 becomes "12,5". The comma is replaced to give "12.5". CStr of a
                    ' Double adds no group separators, so the comma can only be the decimal mark.
                    ' Quotes in User are doubled ("O'Neil" becomes "O''Neil"). Datum and Now are
                    ' written in the ISO 8601 form ("s"), whatever the culture. Every value,
                    ' numbers included, is sent as a quoted literal.
                    Dim sql As String = "INSERT INTO WerkstattauftragLohn (WAID, PersonalID, Datum, Menge, [E-Preis], Gesamtpreis, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & CStr(WAID) & "', '" & CStr(PersonalID) & "', '" & Datum.ToString("s") & "', '" & Replace(CStr(Menge), ",", ".") & "', '" & Replace(CStr(EPreis), ",", ".") & "', '" & Replace(CStr(Menge * EPreis), ",", ".") & "', '" & Replace(User, "'", "''") & "', '" & Now.ToString("s") & "')"
                    res = mydb.ExecuteSQL(sql)
                    Dim reader As OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    reader.Read()
                    ' Identity is read only when the insert succeeded; otherwise it stays 0.
                    If res.IsSuccessful Then resp.Identity = CLng(reader("ID"))
                    reader.Close()
                    If res.IsSuccessful Then
                        resp.IsSuccessful = True
                        resp.Message = "Order Work Position successfully created"
                        resp.MessageID = 630
                    Else
                        resp.IsSuccessful = res.IsSuccessful
                        resp.Message = res.Message
                        resp.MessageID = res.MessageID
                    End If
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
            Catch ex As SqlException
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -2
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
            End Try
            ' Both catches fall through to this line, so resp is returned on every path, including
            ' after an exception.
            Return resp
        End Function

        ''' <summary>
        ''' Web-service entry point for adding a labour line, in the same shape as the item-line
        ''' overloads. The Database and helper objects are created in their Dim statements, before
        ''' Try, so exceptions there reach the caller.
        ''' </summary>
        Public Shared Function CreateOrderWorkPosition(ConnectionString As String, WAID As Integer, PersonalID As Integer, Datum As Date, Menge As Double, EPreis As Double, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response
            Dim resp As General.Database.Insert_Response
            Dim db As New General.Database(ConnectionString)
            Dim reg As New General.Registration(db)
            Dim res As General.General_Response
            Dim ord As New WorkshopERP.Orders(db)
            Try
                res = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If res.IsSuccessful Then
                    resp = ord.CreateOrderWorkPosition(WAID, PersonalID, Datum, Menge, EPreis, User)
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
                Return resp
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
                Return resp
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites a labour line's person, date, quantity and prices by ID. WAID is not a
        ''' parameter, so the line stays on its order, and no stock or movement rows are involved.
        ''' </summary>
        Public Function UpdateOrderWorkPosition(ID As Integer, PersonalID As Integer, Datum As Date, Menge As Double, EPreis As Double, User As String) As General.General_Response
            Dim resp As General.General_Response
            Dim reg As New General.Registration(mydb)
            Try
                Dim res As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                If res.IsSuccessful Then
                    ' Gesamtpreis is recomputed: Menge 1.5 and EPreis 40 store 60. Datum is
                    ' written in the "s" form, so the date text does not depend on the culture.
                    Dim sql As String = "UPDATE WerkstattauftragLohn SET PersonalID='" & CStr(PersonalID) & "', Datum='" & Datum.ToString("s") & "', Menge='" & Replace(CStr(Menge), ",", ".") & " ', [E-Preis]='" & Replace(CStr(EPreis), ",", ".") & "', Gesamtpreis='" & Replace(CStr(Menge * EPreis), ",", ".") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now.ToString("s") & "' WHERE ID=" & CStr(ID)
                    res = mydb.ExecuteSQL(sql)
                    ' 631 marks an updated labour line; a failure passes through ExecuteSQL's
                    ' response.
                    If res.IsSuccessful Then
                        resp.IsSuccessful = True
                        resp.Message = "Order Work Position successfully updated"
                        resp.MessageID = 631
                    Else
                        resp.IsSuccessful = res.IsSuccessful
                        resp.Message = res.Message
                        resp.MessageID = res.MessageID
                    End If
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
            Catch ex As SqlException
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -2
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
            End Try
            Return resp
        End Function

        ''' <summary>
        ''' Web-service entry point for updating a labour line: its own Database,
        ''' ValidateWebservicePermission for "frmWAErfassen", a hand-over to the instance method and
        ''' disposal in Finally.
        ''' </summary>
        Public Shared Function UpdateOrderWorkPosition(ConnectionString As String, ID As Integer, PersonalID As Integer, Datum As Date, Menge As Double, EPreis As Double, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim resp As General.General_Response
            Dim db As New General.Database(ConnectionString)
            Dim reg As New General.Registration(db)
            Dim res As General.General_Response
            Dim ord As New WorkshopERP.Orders(db)
            Try
                res = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If res.IsSuccessful Then
                    resp = ord.UpdateOrderWorkPosition(ID, PersonalID, Datum, Menge, EPreis, User)
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
                Return resp
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
                Return resp
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes labour line ID. The instance methods never dispose mydb, so the caller keeps
        ''' ownership of it.
        ''' </summary>
        Public Function DeleteOrderWorkPosition(ID As Integer, User As String) As General.General_Response
            ' Only the WerkstattauftragLohn row is deleted, since labour lines have no movements
            ' to remove. 632 marks success, and failures pass through the response of
            ' ValidateRight or ExecuteSQL.
            Dim resp As General.General_Response
            Dim reg As New General.Registration(mydb)
            Try
                Dim res As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                If res.IsSuccessful Then
                    Dim sql As String = "DELETE FROM WerkstattauftragLohn WHERE ID=" & Str(ID)
                    res = mydb.ExecuteSQL(sql)
                    If res.IsSuccessful Then
                        resp.IsSuccessful = True
                        resp.Message = "Order Work Position successfully deleted"
                        resp.MessageID = 632
                    Else
                        resp.IsSuccessful = res.IsSuccessful
                        resp.Message = res.Message
                        resp.MessageID = res.MessageID
                    End If
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
            Catch ex As SqlException
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -2
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
            End Try
            Return resp
        End Function

        ''' <summary>
        ''' Web-service entry point for deleting a labour line. It creates and disposes the Database
        ''' that the instance method works on.
        ''' </summary>
        Public Shared Function DeleteOrderWorkPosition(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim resp As General.General_Response
            Dim db As New General.Database(ConnectionString)
            Dim reg As New General.Registration(db)
            Dim res As General.General_Response
            Dim ord As New WorkshopERP.Orders(db)
            Try
                res = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If res.IsSuccessful Then
                    resp = ord.DeleteOrderWorkPosition(ID, User)
                Else
                    resp.IsSuccessful = res.IsSuccessful
                    resp.Message = res.Message
                    resp.MessageID = res.MessageID
                End If
                Return resp
            Catch ex As Exception
                resp.IsSuccessful = False
                resp.Message = ex.Message
                resp.MessageID = -1
                Return resp
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Lists labour lines from abfr_walohnabrdetail with the same array layout as
        ''' GetOrderItemPositions: element 0 holds the status and elements 1 to N the rows. A lone
        ''' element 0 stands for an empty result, a refused right or an error. WAID above 0 selects
        ''' every line of that order; otherwise ID selects by line key.
        ''' </summary>
        Public Function GetOrderWorkPositions(ID As Integer, WAID As Integer, User As String) As OrderWorkPosition_Response()
            Dim reg As New General.Registration(mydb)
            Dim res As General.General_Response
            Dim resp() As OrderWorkPosition_Response
            Try
                Dim sql As String
                If WAID > 0 Then
                    sql = "SELECT * FROM abfr_walohnabrdetail WHERE WAID=" & Str(WAID)
                Else
                    sql = "SELECT * FROm abfr_walohnabrdetail WHERE ID=" & Str(ID)
                End If
                res = reg.ValidateRight(User, "frmWerkstattauftrag")
                If res.IsSuccessful Then
                    Dim dt As DataTable = mydb.FillDataTable(sql)
                    If dt.Rows.Count > 0 Then
                        ' Two rows give ReDim resp(2) and three elements. PersonalName,
                        ' Mengeneinheit and Bemerkung are the only string fields, and they are
                        ' emptied in the status element.
                        ReDim resp(dt.Rows.Count)
                        resp(0).IsSuccessful = True
                        resp(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
                        resp(0).MessageID = 613
                        resp(0).PersonalName = ""
                        resp(0).Mengeneinheit = ""
                        resp(0).Bemerkung = ""
                        For i As Integer = 1 To dt.Rows.Count
                            resp(i).IsSuccessful = True
                            resp(i).Message = "List successful - Row:" & Str(i)
                            resp(i).MessageID = 613
                            resp(i).Index = i
                            resp(i).PositionID = CInt(dt.Rows(i - 1)("ID"))
                            resp(i).WAID = CInt(dt.Rows(i - 1)("WAID"))
                            resp(i).PersonalID = CInt(dt.Rows(i - 1)("PersonalID"))
                            ' PersonalName is filled from the FahrerName column of the source.
                            resp(i).PersonalName = dt.Rows(i - 1)("FahrerName").ToString()
                            resp(i).Mengeneinheit = dt.Rows(i - 1)("Mengeneinheit").ToString()
                            ' CDate of a DB null Datum throws, which discards the whole list and
                            ' returns the -1 element.
                            resp(i).Datum = CDate(dt.Rows(i - 1)("Datum"))
                            resp(i).Menge = CDbl(dt.Rows(i - 1)("Menge"))
                            resp(i).EPreis = CDbl(dt.Rows(i - 1)("E-Preis"))
                            resp(i).Gesamtpreis = CDbl(dt.Rows(i - 1)("Gesamtpreis"))
                            resp(i).Bemerkung = dt.Rows(i - 1)("Bemerkung").ToString()
                        Next
                    Else
                        ' 614 with IsSuccessful True marks an empty list.
                        ReDim resp(0)
                        resp(0).IsSuccessful = True
                        resp(0).Message = "List successful - No records"
                        resp(0).MessageID = 614
                        resp(0).PersonalName = ""
                        resp(0).Mengeneinheit = ""
                        resp(0).Bemerkung = ""
                    End If
                Else
                    ReDim resp(0)
                    resp(0).IsSuccessful = res.IsSuccessful
                    resp(0).Message = res.Message
                    resp(0).MessageID = res.MessageID
                    resp(0).PersonalName = ""
                    resp(0).Mengeneinheit = ""
                    resp(0).Bemerkung = ""
                End If
                Return resp
            Catch ex As SqlException
                ReDim resp(0)
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -2
                resp(0).PersonalName = ""
                resp(0).Mengeneinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            Catch ex As Exception
                ReDim resp(0)
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -1
                resp(0).PersonalName = ""
                resp(0).Mengeneinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            End Try
        End Function

        ''' <summary>
        ''' Web-service entry point for listing labour lines. It checks "frmWerkstattauftrag" and
        ''' passes the instance array through, or builds the one-element array itself on refusal or
        ''' exception.
        ''' </summary>
        Public Shared Function GetOrderWorkPositions(ConnectionString As String, ID As Integer, WAID As Integer, User As String, Password As String, DeviceID As String) As OrderWorkPosition_Response()
            Dim db As New General.Database(ConnectionString)
            Dim reg As New General.Registration(db)
            Dim ord As New WorkshopERP.Orders(db)
            Dim res As General.General_Response
            Dim resp() As OrderWorkPosition_Response
            Try
                res = reg.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If res.IsSuccessful Then
                    resp = ord.GetOrderWorkPositions(ID, WAID, User)
                Else
                    ReDim resp(0)
                    resp(0).IsSuccessful = res.IsSuccessful
                    resp(0).Message = res.Message
                    resp(0).MessageID = res.MessageID
                    resp(0).PersonalName = ""
                    resp(0).Mengeneinheit = ""
                    resp(0).Bemerkung = ""
                End If
                Return resp
            Catch ex As Exception
                ReDim resp(0)
                resp(0).IsSuccessful = False
                resp(0).Message = ex.Message
                resp(0).MessageID = -1
                resp(0).PersonalName = ""
                resp(0).Mengeneinheit = ""
                resp(0).Bemerkung = ""
                Return resp
            Finally
                db.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' One entry of the item-line list. Element 0 uses only the status fields and empty
        ''' strings, while entries 1 to N add the row data, with Index equal to the array position.
        ''' </summary>
        Structure OrderItemPosition_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim PositionID As Integer
            Dim WAID As Integer
            Dim ArtikelID As Integer
            Dim ArtikelNr As String
            Dim Artikelbez As String
            Dim Mengeneinheit As String
            Dim Lagerstelle As String
            Dim freieArtikelNr As String
            Dim freieArtikelbez As String
            Dim freieArtikeleinheit As String
            Dim Menge As Double
            Dim EPreis As Double
            Dim Gesamtpreis As Double
            Dim Bemerkung As String
        End Structure


        ''' <summary>
        ''' One entry of the labour-line list, laid out like OrderItemPosition_Response but with
        ''' PersonalID, PersonalName and Datum in place of the article and location fields.
        ''' </summary>
        Structure OrderWorkPosition_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim PositionID As Integer
            Dim WAID As Integer
            Dim PersonalID As Integer
            Dim PersonalName As String
            Dim Mengeneinheit As String
            Dim Datum As Date
            Dim Menge As Double
            Dim EPreis As Double
            Dim Gesamtpreis As Double
            Dim Bemerkung As String
        End Structure


        ''' <summary>
        ''' Order record that begins with the same IsSuccessful, Message, MessageID and Index status
        ''' fields as the list responses.
        ''' </summary>
        Structure Order_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim WAID As Integer
            Dim KFZNr As Integer
            Dim Kennzeichen As String
            Dim Hersteller As String
            Dim Modell As String
            Dim FahrgestellNr As String
            Dim Zulassung As Date
            Dim Fahrzeugart As String
            Dim WANr As String
            Dim WABez As String
            Dim Kilometerstand As Integer
            Dim LauflEinheit As Integer
            Dim Fahrleistung As Integer
            Dim LauflFormat As String
            Dim Datum As Date
            Dim Zeitvorgabe As Integer
            Dim Auftragsart As String
            Dim Erledigt As Boolean
            Dim Fremdauftrag As Boolean
            Dim Verkauf As Boolean
            Dim PersonalID As Integer
            Dim PersonalName As String
            Dim freiesKennzeichen As String
            Dim freieZulassung As String
            Dim freieFahrgestellNr As String
            Dim Aktuell As Boolean
            Dim Fremdfahrzeug As Boolean
            Dim Summe As Double
            Dim KundenNr As Integer
            Dim WAKundenNr As Integer
            Dim DebitorNr As String
            Dim Firma As String
            Dim TerminVon As Date
            Dim TerminBis As Date
            Dim Gebucht As Boolean
            Dim TerminGUID As String
            Dim Standort As String
            ''' <summary>
            ''' Freifeld0 to Freifeld19 are strings, Freifeld20 to Freifeld24 dates and Freifeld25
            ''' to Freifeld29 booleans, so a free field's type follows from its number.
            ''' </summary>
            Dim Freifeld0 As String
            Dim Freifeld1 As String
            Dim Freifeld2 As String
            Dim Freifeld3 As String
            Dim Freifeld4 As String
            Dim Freifeld5 As String
            Dim Freifeld6 As String
            Dim Freifeld7 As String
            Dim Freifeld8 As String
            Dim Freifeld9 As String
            Dim Freifeld10 As String
            Dim Freifeld11 As String
            Dim Freifeld12 As String
            Dim Freifeld13 As String
            Dim Freifeld14 As String
            Dim Freifeld15 As String
            Dim Freifeld16 As String
            Dim Freifeld17 As String
            Dim Freifeld18 As String
            Dim Freifeld19 As String
            Dim Freifeld20 As Date
            Dim Freifeld21 As Date
            Dim Freifeld22 As Date
            Dim Freifeld23 As Date
            Dim Freifeld24 As Date
            Dim Freifeld25 As Boolean
            Dim Freifeld26 As Boolean
            Dim Freifeld27 As Boolean
            Dim Freifeld28 As Boolean
            Dim Freifeld29 As Boolean
        End Structure


    End Class

End Class
