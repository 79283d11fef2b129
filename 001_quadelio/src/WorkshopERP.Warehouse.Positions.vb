Imports Microsoft.Data.SqlClient

Partial Public Class WorkshopERP

    Partial Public Class Warehouse

        ''' <summary>
        ''' Per-row result for an inventory listing. The IsSuccessful, Message and MessageID trio
        ''' carries the outcome and Index places the row in the set. The other fields carry article
        ''' data and quantities for one Lagerstelle. Compared with StockInventory_Response, it adds
        ''' IstBestand, Differenz and Datum. IstBestand and Datum share their names with the
        ''' Inventurliste columns that UpdateInventoryPosition writes.
        ''' </summary>
        Public Structure ItemInventory_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer

            Public Index As Integer

            Public ArtikelID As Integer
            Public ArtikelNr As String
            Public Artikelbez As String
            Public Mengeneinheit As String
            Public Kategorie As String
            Public Lagerstelle As String
            Public Lagerplatz As String
            Public tempBEK As Double
            Public Zugang As Double
            Public Abgang As Double
            Public Bestand As Double
            Public IstBestand As Double
            Public Differenz As Double
            Public Datum As Date

        End Structure

        ''' <summary>
        ''' Per-row result for where an article is kept (Lagerstelle, Kurzbezeichnung, Lagerplatz)
        ''' together with its Mindestmenge and Mindestbestellmenge. It uses the same outcome fields
        ''' and Index as the other response structures.
        ''' </summary>
        Public Structure ItemPosition_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer

            Public Index As Integer

            Public ArtikelID As Integer
            Public Lagerstelle As String
            Public Kurzbezeichnung As String
            Public Lagerplatz As String
            Public Mindestmenge As Double
            Public Mindestbestellmenge As Double

        End Structure

        ''' <summary>
        ''' Same layout as ItemInventory_Response up to Bestand, without the IstBestand, Differenz
        ''' and Datum fields.
        ''' </summary>
        Public Structure StockInventory_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer

            Public Index As Integer

            Public ArtikelID As Integer
            Public ArtikelNr As String
            Public Artikelbez As String
            Public Mengeneinheit As String
            Public Kategorie As String
            Public Lagerstelle As String
            Public Lagerplatz As String
            Public tempBEK As Double
            Public Zugang As Double
            Public Abgang As Double
            Public Bestand As Double

        End Structure

        ''' <summary>
        ''' Webservice entry for creating an inventory row. It opens its own Database from
        ''' ConnectionString and binds a Registration and a Warehouse to that same connection. It
        ''' checks User, Password and DeviceID against the "frmArtikel" webservice permission, and
        ''' only on success delegates to the instance CreateInventoryPosition. Because db is
        ''' disposed in Finally on every path, the Warehouse built here must not be kept or reused
        ''' after the call returns.
        ''' </summary>
        Public Shared Function CreateInventoryPosition(ConnectionString As String, ArtikelID As Integer, Lagerstelle As String, IstBestand As Double, Datum As Date,
                                                       User As String, Password As String, DeviceID As String) As General.Database.Insert_Response

            Dim myResponse As General.Database.Insert_Response
            Dim myGeneralResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myWarehouse As New Warehouse(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    ' The delegated call runs on the same db, so any Identity it returns was
                    ' produced on the connection that is disposed below.
                    myResponse = myWarehouse.CreateInventoryPosition(ArtikelID, Lagerstelle, IstBestand, Datum, User)
                Else
                    ' A refused permission is passed through unchanged, so the caller sees the
                    ' Registration message and MessageID instead of a Warehouse code.
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                ' At this level every exception, database errors included, maps to MessageID -1.
                ' Only the instance methods separate SqlException out as -2.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                db.Dispose()
            End Try

            CreateInventoryPosition = myResponse

        End Function

        ''' <summary>
        ''' Instance update of Inventurliste rows identified by ArtikelID plus Lagerstelle, run on
        ''' this Warehouse's mydb connection. Only the "frmArtikel" right for User is checked here.
        ''' The webservice overload checks password and device before calling in. Success returns
        ''' MessageID 661; a failed ExecuteSQL passes its own response through unchanged.
        ''' </summary>
        Public Function UpdateInventoryPosition(ArtikelID As Integer, Lagerstelle As String, IstBestand As Double, Datum As Date, User As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)

            Try
                Dim SQL As String
                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmArtikel")
                If (myGeneralResponse.IsSuccessful) Then

                    ' Values are written as SQL text. IstBestand is converted to a string in the
                    ' current culture and its comma swapped for a dot, so 1234,5 under a
                    ' comma-decimal culture becomes 1234.5. Datum and the access stamp use the "s"
                    ' format, yyyy-MM-ddTHH:mm:ss, which does not depend on culture. Single quotes
                    ' in User and Lagerstelle are doubled, so ab'c becomes ab''c and stays inside
                    ' its literal. LetzterZugriff_Benutzer and LetzterZugriff_Datum record who
                    ' changed the row and when.
                    SQL = "UPDATE Inventurliste SET IstBestand='" & Replace(IstBestand, ",", ".") & " ', Datum='" & Datum.ToString("s") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ArtikelID=" & ArtikelID & " AND Lagerstelle='" & Replace(Lagerstelle, "'", "''") & "'"

                    'and update Position:
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    ' Only the outcome of ExecuteSQL is checked here. The number of rows the
                    ' UPDATE touched is never read.
                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Position successfully updated"
                        myResponse.MessageID = 661
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If

                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                ' SqlException must stay before the general Exception clause. Otherwise it would
                ' be caught as Exception and database errors would lose their distinct MessageID
                ' -2.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            UpdateInventoryPosition = myResponse

        End Function

        ''' <summary>
        ''' Webservice overload with the same order as the shared CreateInventoryPosition: open a
        ''' fresh connection, check the "frmArtikel" webservice permission, delegate, then dispose.
        ''' The instance UpdateInventoryPosition validates the "frmArtikel" right again with
        ''' ValidateRight before it runs its UPDATE, so a user needs both checks to pass.
        ''' </summary>
        Public Shared Function UpdateInventoryPosition(ConnectionString As String, ArtikelID As Integer, Lagerstelle As String, IstBestand As Double, Datum As Date,
                                                       User As String, Password As String, DeviceID As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myWarehouse As New Warehouse(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    ' Identifiers and values are handed over unchanged. Quoting and decimal
                    ' formatting happen inside the instance method.
                    myResponse = myWarehouse.UpdateInventoryPosition(ArtikelID, Lagerstelle, IstBestand, Datum, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                ' Disposing here ends the connection used by the delegated call, whether that call
                ' returned a success or an error response.
                db.Dispose()
            End Try

            UpdateInventoryPosition = myResponse

        End Function

        ''' <summary>
        ''' Removes every Inventurliste row that matches ArtikelID and Lagerstelle, after the
        ''' "frmArtikel" right check. Success returns MessageID 662, the same code
        ''' DeleteReceiptPosition uses for its deletes. A failed ExecuteSQL passes its response
        ''' through unchanged.
        ''' </summary>
        Public Function DeleteInventoryPosition(ArtikelID As Integer, Lagerstelle As String, User As String) As General.General_Response

            Dim myGeneralResponse As General.General_Response
            Dim myResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)
            Dim myWarehouse As New Warehouse(mydb)

            Try
                Dim SQL As String

                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmArtikel")
                If (myGeneralResponse.IsSuccessful) Then

                    ' Str renders a non-negative Integer with a leading space, so 42 becomes "
                    ' 42", which SQL ignores. Lagerstelle has its single quotes doubled, as in the
                    ' update.
                    SQL = "DELETE FROM Inventurliste WHERE ArtikelID=" & Str(ArtikelID) & " AND Lagerstelle='" & Replace(Lagerstelle, "'", "''") & "'"

                    'and delete inventory-position:
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Position successfully deleted"
                        myResponse.MessageID = 662
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            DeleteInventoryPosition = myResponse

        End Function

        ''' <summary>
        ''' Webservice wrapper for DeleteInventoryPosition. It follows the same steps as the other
        ''' shared overloads: one connection per call, the "frmArtikel" webservice permission first,
        ''' then delegation, with dispose in Finally.
        ''' </summary>
        Public Shared Function DeleteInventoryPosition(ConnectionString As String, ArtikelID As Integer, Lagerstelle As String, User As String, Password As String, DeviceID As String) As General.General_Response

            Dim myGeneralResponse As General.General_Response
            Dim myResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myWarehouse As New Warehouse(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    myResponse = myWarehouse.DeleteInventoryPosition(ArtikelID, Lagerstelle, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                ' Exceptions in the instance method are already turned into responses there. This
                ' clause catches those raised while opening the connection or checking permission.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                db.Dispose()
            End Try

            DeleteInventoryPosition = myResponse

        End Function

        ''' <summary>
        ''' Private printer record, holding how a label printer is reached (TargetType,
        ''' HostNameOrPath, Port) and its PrinterLanguage. LabelPrinter_Response carries only
        ''' PrinterID, DisplayName and PrinterLanguage from this record, leaving out TargetType,
        ''' HostNameOrPath and Port.
        ''' </summary>
        Private Structure LabelPrinterConfig
            Dim PrinterID As Integer
            Dim DisplayName As String
            Dim TargetType As String
            Dim HostNameOrPath As String
            Dim Port As Integer
            Dim PrinterLanguage As String
        End Structure

        ''' <summary>
        ''' Structure containing all information, relating to the LabelPrinters Return Value of GetLabelPrinters.
        ''' </summary>
        Public Structure LabelPrinter_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer

            Dim Index As Integer

            Dim PrinterID As Integer
            Dim DisplayName As String
            Dim PrinterLanguage As String
        End Structure

        ''' <summary>
        ''' Pairs a template ID with its template content, stored as a JSON string.
        ''' </summary>
        Private Structure LabelTemplateConfig
            Public TemplateID As Integer
            Public TemplateJson As String
        End Structure

        ''' <summary>
        ''' One receipt position as a flat record: article number, matchcode and Bezeichnung,
        ''' supplier number and name, Lagerstelle, Menge, EPreis and Datum.
        ''' </summary>
        Private Structure ReceiptLabelData
            Public ReceiptPositionID As Integer
            Public ArtikelNr As String
            Public ArtikelMatchcode As String
            Public ArtikelBezeichnung As String
            Public LieferantenNr As String
            Public Lieferant As String
            Public Lagerstelle As String
            Public Menge As Double
            Public EPreis As Double
            Public Datum As Date
        End Structure

        ''' <summary>
        ''' Books one receipt movement into Lagerbewegungen and returns its new ID in Identity. The
        ''' steps run in this order: check the "frmLagerzugang" right, skip any article for which
        ''' Items.CheckNoStockItem returns True, insert the movement tagged with LAGERZUGANG, read
        ''' back the identity, then pass EPreis to UpdateSupplierPricelist. The final IsSuccessful
        ''' reflects the price-list step, so a success means the INSERT and the supplier price
        ''' update both reported success. SqlException gives MessageID -2 and any other exception
        ''' -1.
        ''' </summary>
        Public Function CreateReceiptPosition(ArtikelID As Integer, LieferantenNr As Integer, Menge As Double, EPreis As Double, Lagerstelle As String, User As String) As General.Database.Insert_Response
            Dim myResponse As General.Database.Insert_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)
            Dim myItem As New Items(mydb)

            Try
                Dim SQL As String

                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmLagerzugang")
                If (myGeneralResponse.IsSuccessful) Then

                    ' When CheckNoStockItem returns True, no movement is written, the price list
                    ' is not touched, IsSuccessful is False and MessageID is 660.
                    If (myItem.CheckNoStockItem(ArtikelID) = False) Then

                        ' LieferantenNr is stored in the LieferantenID column. Every value is sent
                        ' as a quoted literal, integers included. Menge and EPreis get the
                        ' comma-to-dot swap, so 3,75 becomes 3.75 under a comma-decimal culture.
                        ' Datum and LetzterZugriff_Datum each come from their own call to Now in
                        ' "s" format, so they can differ by the time between the two calls.
                        SQL = "INSERT INTO Lagerbewegungen (Bewegart, ArtikelID, LieferantenID, Menge, [E-Preis], Lagerstelle, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES " &
                            "('" & LAGERZUGANG & "', '" & ArtikelID & "', '" & LieferantenNr & "', '" & Replace(Menge, ",", ".") & "', " &
                            "'" & Replace(EPreis, ",", ".") & "', '" & Replace(Lagerstelle, "'", "''") & "', '" & Now().ToString("s") & "', '" & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"

                        'and create Receiptposition:
                        myGeneralResponse = mydb.ExecuteSQL(SQL)
                        'Return the Identity:

                        Dim objReader As OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                        ' @@IDENTITY returns the last identity value created on this connection,
                        ' so the query must follow the INSERT on the same mydb. If another insert
                        ' ran on mydb in between, this would return that row's ID instead.
                        objReader.Read()
                        ' The identity query runs even if the INSERT failed. Its value is copied
                        ' into Identity only when the INSERT succeeded; otherwise Identity keeps
                        ' its initial value.
                        If (myGeneralResponse.IsSuccessful) Then myResponse.Identity = objReader("ID")
                        ' Closing the reader here means no open reader is still holding the
                        ' connection when UpdateSupplierPricelist runs its own command on mydb.
                        objReader.Close()

                        If (myGeneralResponse.IsSuccessful) Then
                            'Update Supplier Pricelist:
                            myGeneralResponse = myItem.UpdateSupplierPricelist(ArtikelID, LieferantenNr, EPreis, User)

                            If (myGeneralResponse.IsSuccessful = True) Then
                                myResponse.IsSuccessful = True
                                myResponse.Message = "Position successfully created"
                                myResponse.MessageID = 660
                            Else
                                ' When the price-list update fails, its message and MessageID are
                                ' returned. The Identity already set from the INSERT is kept in
                                ' the response.
                                myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                                myResponse.Message = myGeneralResponse.Message
                                myResponse.MessageID = myGeneralResponse.MessageID
                            End If
                        Else
                            myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                            myResponse.Message = myGeneralResponse.Message
                            myResponse.MessageID = myGeneralResponse.MessageID
                        End If
                    Else
                        myResponse.IsSuccessful = False
                        myResponse.Message = "Position successfully created"
                        myResponse.MessageID = 660
                    End If
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                ' Database errors from the INSERT, the identity read or the price-list step all
                ' end here with MessageID -2. Identity keeps whatever value it already had.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            CreateReceiptPosition = myResponse

        End Function

        ''' <summary>
        ''' Webservice wrapper for receipt creation. It checks the "frmLagerzugang" webservice
        ''' permission, the same form name the instance method later validates with ValidateRight.
        ''' The Insert_Response, including Identity, is returned exactly as the instance call
        ''' produced it. On a permission failure or an exception, Identity is never set here.
        ''' </summary>
        Public Shared Function CreateReceiptPosition(ConnectionString As String, ArtikelID As Integer, LieferantenNr As Integer, Menge As Double,
                                                     EPreis As Double, Lagerstelle As String, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response

            Dim myResponse As General.Database.Insert_Response
            Dim myGeneralResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myWarehouse As New Warehouse(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmLagerzugang", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    ' Menge and EPreis reach the instance method as Doubles. Their conversion to
                    ' dot-decimal SQL text happens there, not here.
                    myResponse = myWarehouse.CreateReceiptPosition(ArtikelID, LieferantenNr, Menge, EPreis, Lagerstelle, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                db.Dispose()
            End Try

            CreateReceiptPosition = myResponse

        End Function

        ''' <summary>
        ''' Deletes one Lagerbewegungen row by ID after the "frmLagerzugang" right check. The
        ''' Bewegart condition limits it to rows tagged LAGERZUGANG, so an ID that belongs to
        ''' another movement type matches nothing and is left as is. Success returns MessageID 662.
        ''' </summary>
        Public Function DeleteReceiptPosition(ID As Integer, User As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)

            Try
                Dim SQL As String
                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmLagerzugang")
                If (myGeneralResponse.IsSuccessful) Then

                    ' Str(ID) adds a leading space for non-negative IDs, which SQL ignores.
                    SQL = "DELETE FROM Lagerbewegungen WHERE ID=" & Str(ID) & " AND Bewegart=" & LAGERZUGANG

                    'and delete Receiptposition:
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Position successfully deleted"
                        myResponse.MessageID = 662
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                ' As in the other instance methods, SqlException is handled before Exception, so
                ' database errors keep MessageID -2.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            DeleteReceiptPosition = myResponse

        End Function

        ''' <summary>
        ''' Webservice wrapper for DeleteReceiptPosition, following the same order of open
        ''' connection, check the "frmLagerzugang" webservice permission, delegate, dispose.
        ''' </summary>
        Public Shared Function DeleteReceiptPosition(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General.General_Response

            Dim myGeneralResponse As General.General_Response
            Dim myResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myWarehouse As New Warehouse(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmLagerzugang", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    ' Only the row ID and User are passed on. The instance method adds the
                    ' LAGERZUGANG condition itself.
                    myResponse = myWarehouse.DeleteReceiptPosition(ID, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                ' The connection is closed only after the delegated delete has returned, so it
                ' stays open for the whole permission-plus-delete sequence.
                db.Dispose()
            End Try

            DeleteReceiptPosition = myResponse

        End Function

    End Class

End Class
