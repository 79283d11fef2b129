Partial Public Class WorkshopERP
    Partial Public Class Items
        ''' <summary>
        ''' Carries one item's master data together with status fields. In list results, entry 0
        ''' holds only status and Index numbers the item entries. Failure paths set the string
        ''' fields to "" so callers never see Nothing there. Numeric and date fields stay at their
        ''' defaults.
        ''' </summary>
        Public Structure MasterData_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            ''' <summary>
            ''' Index is the 1-based position in GetMasterDataMatchcode's array. It is 0 in the
            ''' summary entry and in single lookups.
            ''' </summary>
            Public Index As Integer
            Public ArtikelID As Integer
            Public ArtikelNr As String
            Public Artikelbez As String
            Public ArtikelbezLang As String
            Public Kategorie As String
            Public Einkaufspreis As Double
            Public BewertungsEk As Double
            Public EANCode As String
            Public Mengeneinheit As String
            Public keinLager As Boolean
            Public Altteil As Boolean
            Public Auslage As Boolean
            Public Archiv As Boolean
            ''' <summary>
            ''' LetzterEK, LetzterEKDatum and LetzterLieferant come from the E-Preis, Datum and
            ''' Lieferantenname columns of abfr_bestellvorschlag. They keep 0, the default date and
            ''' "" when no row of that view is joined.
            ''' </summary>
            Public LetzterEK As Double
            Public LetzterEKDatum As DateTime
            Public LetzterLieferant As String
            ''' <summary>
            ''' bEK is filled from Warehouse.GetItemBEK for the item ID. It is kept separate from
            ''' BewertungsEk, which is read straight from Artikel.
            ''' </summary>
            Public bEK As Double
        End Structure

        ''' <summary>
        ''' Looks up one non-archived item by EAN code or ID after the "frmArtikel" right check. It
        ''' returns 650 when found and 651 when not found, passes on the right check's response when
        ''' that fails, and returns -1 for any exception, SqlException included, because only
        ''' System.Exception is caught.
        ''' </summary>
        Public Function GetMasterDataID(ByVal ArtikelID As String, ByVal User As String) As MasterData_Response
            Dim mdata_response As New MasterData_Response
            Dim registration As New General.Registration(mydb)
            Dim warehouse As New Warehouse(mydb)
            Try
                'Validate right
                Dim vr As General.General_Response = registration.ValidateRight(User, "frmArtikel")
                If vr.IsSuccessful Then
                    'EAN bzw. ID übergeben
                    Dim DataReader As OleDb.OleDbDataReader
                    Dim SQL As String
                    ' Length decides the key. A value of 10 or more characters is treated as an
                    ' EAN and compared as text with Artikel.EANCode and with any
                    ' Artikelpreisliste.EANCode. A shorter value is treated as a numeric ID. For
                    ' example, "1234567890123" (13 characters) searches EANs and "1234" searches
                    ' Artikel.ID. Len(Nothing) is 0, so Nothing takes the ID branch.
                    If Len(ArtikelID) >= 10 Then
                        ' AND binds tighter than OR, so the filter reads (not archived AND item
                        ' EAN matches) OR (not archived AND price-list EAN matches). The outer
                        ' joins can yield several rows per item, e.g. one per price-list entry.
                        SQL = "SELECT Artikel.*, abfr_bestellvorschlag.Lieferantenname, abfr_bestellvorschlag.Datum, abfr_bestellvorschlag.[E-Preis] " &
                            "FROM abfr_bestellvorschlag RIGHT OUTER JOIN " &
                                "Artikel ON abfr_bestellvorschlag.ArtikelID = Artikel.ID LEFT OUTER JOIN " &
                                "Artikelpreisliste ON Artikel.ID = Artikelpreisliste.ArtikelID " &
                            "WHERE (Artikel.Archiv='False') AND (Artikel.EANCode='" & Replace(ArtikelID, "'", "''") & "') OR (Artikel.Archiv='False') AND (Artikelpreisliste.EANCode='" & Replace(ArtikelID, "'", "''") & "')"
                    Else
                        ' Str converts the string to a number and back, so "1234" becomes " 1234".
                        ' A non-numeric value throws, which the catch turns into -1. Archiv is
                        ' compared with the text 'False'.
                        SQL = "SELECT Artikel.*, abfr_bestellvorschlag.Lieferantenname, abfr_bestellvorschlag.Datum, abfr_bestellvorschlag.[E-Preis] FROM Artikel LEFT OUTER JOIN abfr_bestellvorschlag ON Artikel.ID = abfr_bestellvorschlag.ArtikelID WHERE (Artikel.Archiv='False') AND (Artikel.ID=" & Str(ArtikelID) & ")"
                    End If
                    DataReader = mydb.FillSqlDataReader(SQL)
                    ' Only the first returned row is used; any further rows from the joins are
                    ' ignored.
                    If DataReader.HasRows Then
                        DataReader.Read()
                        mdata_response.IsSuccessful = True
                        mdata_response.Message = "Data set found for item" & Str(ArtikelID)
                        mdata_response.MessageID = 650
                        mdata_response.ArtikelID = DataReader("ID")
                        mdata_response.ArtikelNr = DataReader("ArtikelNr").ToString
                        mdata_response.Artikelbez = DataReader("Artikelbez").ToString
                        mdata_response.ArtikelbezLang = DataReader("ArtikelbezLang").ToString
                        mdata_response.Kategorie = DataReader("Kategorie").ToString
                        ' Columns read without ToString are converted directly to the field type.
                        ' A NULL in Einkaufspreis, BewertungsEk or one of the flag columns throws,
                        ' and the whole call returns -1 with that exception's text.
                        mdata_response.Einkaufspreis = DataReader("Einkaufspreis")
                        mdata_response.BewertungsEk = DataReader("BewertungsEk")
                        mdata_response.EANCode = DataReader("EANCode").ToString
                        mdata_response.Mengeneinheit = DataReader("Mengeneinheit").ToString
                        mdata_response.keinLager = DataReader("keinLager")
                        mdata_response.Altteil = DataReader("Altteil")
                        mdata_response.Auslage = DataReader("Auslage")
                        mdata_response.Archiv = DataReader("Archiv")
                        ' A NULL E-Preis means no abfr_bestellvorschlag row was joined. In that
                        ' case only LetzterLieferant is set, to "", and the price and date fields
                        ' keep their defaults.
                        If Not IsDBNull(DataReader("E-Preis")) Then
                            mdata_response.LetzterEK = DataReader("E-Preis") 'EP
                            mdata_response.LetzterEKDatum = DataReader("Datum")
                            mdata_response.LetzterLieferant = DataReader("Lieferantenname").ToString
                        Else
                            mdata_response.LetzterLieferant = ""
                        End If
                        ' Warehouse is created on the same database, and its result is keyed on
                        ' the found row's ID, not on the EAN that was passed in.
                        mdata_response.bEK = warehouse.GetItemBEK(DataReader("ID"))
                    Else
                        ' Not found still returns a filled structure, with code 651 and blank
                        ' strings, not an exception.
                        mdata_response.IsSuccessful = False
                        mdata_response.Message = "No data set found for item" & Str(ArtikelID)
                        mdata_response.MessageID = 651
                        mdata_response.ArtikelNr = ""
                        mdata_response.Artikelbez = ""
                        mdata_response.ArtikelbezLang = ""
                        mdata_response.Kategorie = ""
                        mdata_response.EANCode = ""
                        mdata_response.Mengeneinheit = ""
                        mdata_response.LetzterLieferant = ""
                    End If
                Else
                    ' The right check failed, so no query ran and its flag, message and code pass
                    ' through.
                    mdata_response.IsSuccessful = vr.IsSuccessful
                    mdata_response.Message = vr.Message
                    mdata_response.MessageID = vr.MessageID
                    mdata_response.ArtikelNr = ""
                    mdata_response.Artikelbez = ""
                    mdata_response.ArtikelbezLang = ""
                    mdata_response.Kategorie = ""
                    mdata_response.EANCode = ""
                    mdata_response.Mengeneinheit = ""
                    mdata_response.LetzterLieferant = ""
                End If
                Return mdata_response
            Catch ex As System.Exception
                ' Any exception ends here with -1 and the exception text. Fields already filled
                ' before the error keep their values; the string fields listed are blanked.
                mdata_response.IsSuccessful = False
                mdata_response.Message = ex.Message
                mdata_response.MessageID = -1
                mdata_response.ArtikelNr = ""
                mdata_response.Artikelbez = ""
                mdata_response.ArtikelbezLang = ""
                mdata_response.Kategorie = ""
                mdata_response.EANCode = ""
                mdata_response.Mengeneinheit = ""
                mdata_response.LetzterLieferant = ""
                Return mdata_response
            End Try
        End Function
        ''' <summary>
        ''' Web-service entry point for a single item lookup. It opens its own database, checks
        ''' User, Password and DeviceID against the "frmArtikel" web-service permission, then
        ''' delegates to the instance lookup, which checks the ordinary right again. A Return inside
        ''' Try still runs Finally, so the database is disposed after the result has been built.
        ''' </summary>
        Public Shared Function GetMasterDataID(ByVal ConnectionString As String, ByVal ArtikelID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response
            Dim mdata_response As New MasterData_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim registration As New General.Registration(mydb)
            ' This Items instance shares the per-call database, so every query of the lookup,
            ' including the one made through Warehouse, runs on it.
            Dim item As New Items(mydb)
            Try
                Dim vr As General.General_Response = registration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)
                If vr.IsSuccessful Then
                    mdata_response = item.GetMasterDataID(ArtikelID, User)
                Else
                    mdata_response.IsSuccessful = vr.IsSuccessful
                    mdata_response.Message = vr.Message
                    mdata_response.MessageID = vr.MessageID
                    mdata_response.ArtikelNr = ""
                    mdata_response.Artikelbez = ""
                    mdata_response.ArtikelbezLang = ""
                    mdata_response.Kategorie = ""
                    mdata_response.EANCode = ""
                    mdata_response.Mengeneinheit = ""
                    mdata_response.LetzterLieferant = ""
                End If
                Return mdata_response
            Catch ex As System.Exception
                mdata_response.IsSuccessful = False
                mdata_response.Message = ex.Message
                mdata_response.MessageID = -1
                mdata_response.ArtikelNr = ""
                mdata_response.Artikelbez = ""
                mdata_response.ArtikelbezLang = ""
                mdata_response.Kategorie = ""
                mdata_response.EANCode = ""
                mdata_response.Mengeneinheit = ""
                mdata_response.LetzterLieferant = ""
                Return mdata_response
            Finally
                mydb.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Substring search over item texts and supplier numbers, returning a summary entry
        ''' followed by one entry per matching non-archived item. Codes: 652 when rows were found,
        ''' 653 when none were, the right check's code on refusal, -2 for a SqlException and -1 for
        ''' other exceptions.
        ''' </summary>
        Public Function GetMasterDataMatchcode(ByVal Matchcode As String, ByVal User As String) As MasterData_Response()
            Dim mdata_responses As MasterData_Response()
            Dim registration As New General.Registration(mydb)
            Dim warehouse As New Warehouse(mydb)
            Try
                'Validate right
                Dim vr As General.General_Response = registration.ValidateRight(User, "frmArtikel")
                If vr.IsSuccessful Then
                    'Liste der Artikel 
                    Dim MatchcodeSql As String = Replace(Matchcode, "'", "''")
                    ' The matchcode is tested as '%text%' against ArtikelNr, Artikelbez,
                    ' ArtikelbezLang, HerstellerNr and BestellNr. An empty matchcode gives '%%',
                    ' which matches every non-null value. The INNER JOIN keeps only items whose
                    ' Kategorie matches a KategorieNr, and it returns the category table's text,
                    ' unlike GetMasterDataID. Grouping by every selected column collapses the
                    ' duplicates caused by several price-list matches.
                    Dim SQL As String = "SELECT Artikel.ID, Artikel.ArtikelNr, Artikel.Artikelbez, Artikel.ArtikelbezLang, Artikel.Archiv, Kategorie.Kategorie, Artikel.Einkaufspreis, Artikel.BewertungsEk, Artikel.EANCode, Artikel.Mengeneinheit, Artikel.keinLager, Artikel.Altteil, Artikel.Auslage, Artikel.Archiv, abfr_bestellvorschlag.Lieferantenname, abfr_bestellvorschlag.Datum, abfr_bestellvorschlag.[E-Preis] FROM abfr_bestellvorschlag RIGHT OUTER JOIN Artikel INNER JOIN Kategorie ON Artikel.Kategorie = Kategorie.KategorieNr ON abfr_bestellvorschlag.ArtikelID = Artikel.ID LEFT OUTER JOIN Artikelpreisliste ON Artikel.ID = Artikelpreisliste.ArtikelID WHERE (((Artikel.ArtikelNr) LIKE '%" & MatchcodeSql & "%') OR ((Artikel.Artikelbez) LIKE '%" & MatchcodeSql & "%') OR ((Artikel.ArtikelbezLang) LIKE '%" & MatchcodeSql & "%') OR ((Artikelpreisliste.HerstellerNr) LIKE '%" & MatchcodeSql & "%') OR ((Artikelpreisliste.BestellNr) LIKE '%" & MatchcodeSql & "%')) AND ((Artikel.Archiv)=0) GROUP BY Artikel.ArtikelNr, Artikel.Artikelbez, Artikel.ArtikelbezLang, Artikel.ID, Artikel.Archiv, Kategorie.Kategorie, Artikel.Einkaufspreis, Artikel.BewertungsEk, Artikel.EANCode, Artikel.Mengeneinheit, Artikel.keinLager, Artikel.Altteil, Artikel.Auslage, Artikel.Archiv, abfr_bestellvorschlag.Lieferantenname, abfr_bestellvorschlag.Datum, abfr_bestellvorschlag.[E-Preis] ORDER BY Artikel.ArtikelNr"
                    Dim DataTable As DataTable = mydb.FillDataTable(SQL)
                    If DataTable.Rows.Count > 0 Then
                        ' ReDim sets the upper bound, so the array has Count + 1 elements. Element
                        ' 0 is the summary and element i holds DataTable row i - 1. For example, 3
                        ' rows give indexes 0 to 3, and element 2 holds Rows(1).
                        ReDim mdata_responses(DataTable.Rows.Count)
                        mdata_responses(0).IsSuccessful = True
                        mdata_responses(0).Message = "List successful - Rows:" & Str(DataTable.Rows.Count)
                        mdata_responses(0).MessageID = 652
                        mdata_responses(0).ArtikelNr = ""
                        mdata_responses(0).Artikelbez = ""
                        mdata_responses(0).ArtikelbezLang = ""
                        mdata_responses(0).Kategorie = ""
                        mdata_responses(0).EANCode = ""
                        mdata_responses(0).Mengeneinheit = ""
                        mdata_responses(0).LetzterLieferant = ""
                        ' Each entry gets IsSuccessful True and code 652. Str adds a leading
                        ' space, so the message reads "List successful - Row: 1".
                        For i As Integer = 1 To DataTable.Rows.Count
                            mdata_responses(i).IsSuccessful = True
                            mdata_responses(i).Message = "List successful - Row:" & Str(i)
                            mdata_responses(i).MessageID = 652
                            mdata_responses(i).Index = i
                            mdata_responses(i).ArtikelID = DataTable.Rows(i - 1)("ID")
                            mdata_responses(i).ArtikelNr = DataTable.Rows(i - 1)("ArtikelNr").ToString
                            mdata_responses(i).Artikelbez = DataTable.Rows(i - 1)("Artikelbez").ToString
                            mdata_responses(i).ArtikelbezLang = DataTable.Rows(i - 1)("ArtikelbezLang").ToString
                            mdata_responses(i).Kategorie = DataTable.Rows(i - 1)("Kategorie").ToString
                            mdata_responses(i).Einkaufspreis = DataTable.Rows(i - 1)("Einkaufspreis")
                            mdata_responses(i).BewertungsEk = DataTable.Rows(i - 1)("BewertungsEk")
                            mdata_responses(i).EANCode = DataTable.Rows(i - 1)("EANCode").ToString
                            mdata_responses(i).Mengeneinheit = DataTable.Rows(i - 1)("Mengeneinheit").ToString
                            mdata_responses(i).keinLager = DataTable.Rows(i - 1)("keinLager")
                            mdata_responses(i).Altteil = DataTable.Rows(i - 1)("Altteil")
                            mdata_responses(i).Auslage = DataTable.Rows(i - 1)("Auslage")
                            mdata_responses(i).Archiv = DataTable.Rows(i - 1)("Archiv")
                            If Not IsDBNull(DataTable.Rows(i - 1)("E-Preis")) Then
                                mdata_responses(i).LetzterEK = DataTable.Rows(i - 1)("E-Preis") 'EP
                                mdata_responses(i).LetzterEKDatum = DataTable.Rows(i - 1)("Datum")
                                mdata_responses(i).LetzterLieferant = DataTable.Rows(i - 1)("Lieferantenname").ToString
                            Else
                                mdata_responses(i).LetzterLieferant = ""
                            End If
                            ' GetItemBEK is called once for each row, using that row's item ID.
                            mdata_responses(i).bEK = warehouse.GetItemBEK(DataTable.Rows(i - 1)("ID"))
                        Next
                    Else
                        ' An empty result still reports IsSuccessful True. Callers can tell it
                        ' apart from a hit only by code 653 or by the array having a single
                        ' element.
                        ReDim mdata_responses(0)
                        mdata_responses(0).IsSuccessful = True
                        mdata_responses(0).Message = "List successful - No records"
                        mdata_responses(0).MessageID = 653
                        mdata_responses(0).ArtikelNr = ""
                        mdata_responses(0).Artikelbez = ""
                        mdata_responses(0).ArtikelbezLang = ""
                        mdata_responses(0).Kategorie = ""
                        mdata_responses(0).EANCode = ""
                        mdata_responses(0).Mengeneinheit = ""
                        mdata_responses(0).LetzterLieferant = ""
                    End If
                Else
                    ' A refused right check also yields a one-element array, carrying the check's
                    ' own status.
                    ReDim mdata_responses(0)
                    mdata_responses(0).IsSuccessful = vr.IsSuccessful
                    mdata_responses(0).Message = vr.Message
                    mdata_responses(0).MessageID = vr.MessageID
                    mdata_responses(0).ArtikelNr = ""
                    mdata_responses(0).Artikelbez = ""
                    mdata_responses(0).ArtikelbezLang = ""
                    mdata_responses(0).Kategorie = ""
                    mdata_responses(0).EANCode = ""
                    mdata_responses(0).Mengeneinheit = ""
                    mdata_responses(0).LetzterLieferant = ""
                End If
                Return mdata_responses
            Catch ex As Microsoft.Data.SqlClient.SqlException
                ' A SqlException replaces any partly filled array with a single -2 entry.
                ReDim mdata_responses(0)
                mdata_responses(0).IsSuccessful = False
                mdata_responses(0).Message = ex.Message
                mdata_responses(0).MessageID = -2
                mdata_responses(0).ArtikelNr = ""
                mdata_responses(0).Artikelbez = ""
                mdata_responses(0).ArtikelbezLang = ""
                mdata_responses(0).Kategorie = ""
                mdata_responses(0).EANCode = ""
                mdata_responses(0).Mengeneinheit = ""
                mdata_responses(0).LetzterLieferant = ""
                Return mdata_responses
            Catch ex As System.Exception
                ' Any other exception replaces the array with a single -1 entry carrying the
                ' exception text.
                ReDim mdata_responses(0)
                mdata_responses(0).IsSuccessful = False
                mdata_responses(0).Message = ex.Message
                mdata_responses(0).MessageID = -1
                mdata_responses(0).ArtikelNr = ""
                mdata_responses(0).Artikelbez = ""
                mdata_responses(0).ArtikelbezLang = ""
                mdata_responses(0).Kategorie = ""
                mdata_responses(0).EANCode = ""
                mdata_responses(0).Mengeneinheit = ""
                mdata_responses(0).LetzterLieferant = ""
                Return mdata_responses
            End Try
        End Function
        ''' <summary>
        ''' Web-service wrapper for the matchcode search. It uses its own database and the
        ''' "frmArtikel" web-service permission, delegates to the instance search on the same
        ''' database, and disposes the database in Finally after the array has been built.
        ''' </summary>
        Public Shared Function GetMasterDataMatchcode(ByVal ConnectionString As String, ByVal Matchcode As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As MasterData_Response()
            Dim mdata_responses As MasterData_Response()
            Dim mydb As New General.Database(ConnectionString)
            Dim registration As New General.Registration(mydb)
            Dim item As New Items(mydb)
            Try
                Dim vr As General.General_Response = registration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)
                If vr.IsSuccessful Then
                    mdata_responses = item.GetMasterDataMatchcode(Matchcode, User)
                Else
                    ReDim mdata_responses(0)
                    mdata_responses(0).IsSuccessful = vr.IsSuccessful
                    mdata_responses(0).Message = vr.Message
                    mdata_responses(0).MessageID = vr.MessageID
                    mdata_responses(0).ArtikelNr = ""
                    mdata_responses(0).Artikelbez = ""
                    mdata_responses(0).ArtikelbezLang = ""
                    mdata_responses(0).Kategorie = ""
                    mdata_responses(0).EANCode = ""
                    mdata_responses(0).Mengeneinheit = ""
                    mdata_responses(0).LetzterLieferant = ""
                End If
                Return mdata_responses
            Catch ex As System.Exception
                ReDim mdata_responses(0)
                mdata_responses(0).IsSuccessful = False
                mdata_responses(0).Message = ex.Message
                mdata_responses(0).MessageID = -1
                mdata_responses(0).ArtikelNr = ""
                mdata_responses(0).Artikelbez = ""
                mdata_responses(0).ArtikelbezLang = ""
                mdata_responses(0).Kategorie = ""
                mdata_responses(0).EANCode = ""
                mdata_responses(0).Mengeneinheit = ""
                mdata_responses(0).LetzterLieferant = ""
                Return mdata_responses
            Finally
                mydb.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' One warehouse entry, using the same layout as the item list: a summary in entry 0 and
        ''' 1-based Index values for the warehouses.
        ''' </summary>
        Public Structure StockData_Response
            Public IsSuccessful As Boolean
            Public Message As String
            Public MessageID As Integer
            Public Index As Integer
            Public LagerNr As String
            Public Kurzbezeichnung As String
        End Structure

        ''' <summary>
        ''' Lists every Lager row ordered by LagerNr after the "frmLager" right check. It uses the
        ''' same array layout as GetMasterDataMatchcode and the same codes 652 and 653.
        ''' </summary>
        Public Function GetStockData(ByVal User As String) As StockData_Response()
            Dim stock_data As StockData_Response()
            Dim registration As New General.Registration(mydb)
            Try
                'Validate right
                Dim vr As General.General_Response = registration.ValidateRight(User, "frmLager")
                If vr.IsSuccessful Then
                    Dim SQL As String = "SELECT * FROM Lager ORDER BY LagerNr"
                    Dim DataTable As DataTable = mydb.FillDataTable(SQL)
                    If DataTable.Rows.Count > 0 Then
                        ' For example, two warehouses give three elements: the summary at 0 and
                        ' the warehouses at 1 and 2.
                        ReDim stock_data(DataTable.Rows.Count)
                        stock_data(0).IsSuccessful = True
                        stock_data(0).Message = "List successful - Rows:" & Str(DataTable.Rows.Count)
                        stock_data(0).MessageID = 652
                        stock_data(0).LagerNr = ""
                        stock_data(0).Kurzbezeichnung = ""
                        For i As Integer = 1 To DataTable.Rows.Count
                            stock_data(i).IsSuccessful = True
                            stock_data(i).Message = "List successful - Row:" & Str(i)
                            stock_data(i).MessageID = 652
                            stock_data(i).Index = i
                            stock_data(i).LagerNr = DataTable.Rows(i - 1)("LagerNr").ToString
                            stock_data(i).Kurzbezeichnung = DataTable.Rows(i - 1)("Kurzbezeichnung").ToString
                        Next
                    Else
                        ReDim stock_data(0)
                        stock_data(0).IsSuccessful = True
                        stock_data(0).Message = "List successful - No records"
                        stock_data(0).MessageID = 653
                        stock_data(0).LagerNr = ""
                        stock_data(0).Kurzbezeichnung = ""
                    End If
                Else
                    ReDim stock_data(0)
                    stock_data(0).IsSuccessful = vr.IsSuccessful
                    stock_data(0).Message = vr.Message
                    stock_data(0).MessageID = vr.MessageID
                    stock_data(0).LagerNr = ""
                    stock_data(0).Kurzbezeichnung = ""
                End If
                Return stock_data
            Catch ex As Microsoft.Data.SqlClient.SqlException
                ReDim stock_data(0)
                stock_data(0).IsSuccessful = False
                stock_data(0).Message = ex.Message
                stock_data(0).MessageID = -2
                stock_data(0).LagerNr = ""
                stock_data(0).Kurzbezeichnung = ""
                Return stock_data
            Catch ex As System.Exception
                ReDim stock_data(0)
                stock_data(0).IsSuccessful = False
                stock_data(0).Message = ex.Message
                stock_data(0).MessageID = -1
                stock_data(0).LagerNr = ""
                stock_data(0).Kurzbezeichnung = ""
                Return stock_data
            End Try
        End Function
        ''' <summary>
        ''' Web-service wrapper for the warehouse list. It checks the "frmLager" web-service
        ''' permission with Password and DeviceID, delegates on its own database and disposes that
        ''' database in Finally.
        ''' </summary>
        Public Shared Function GetStockData(ByVal ConnectionString As String, ByVal User As String, ByVal Password As String, _
                                     ByVal DeviceID As String) As StockData_Response()
            Dim stock_data As StockData_Response()
            Dim mydb As New General.Database(ConnectionString)
            Dim registration As New General.Registration(mydb)
            Dim item As New Items(mydb)
            Try
                Dim vr As General.General_Response = registration.ValidateWebservicePermission(User, Password, "frmLager", DeviceID)
                If vr.IsSuccessful Then
                    stock_data = item.GetStockData(User)
                Else
                    ReDim stock_data(0)
                    stock_data(0).IsSuccessful = vr.IsSuccessful
                    stock_data(0).Message = vr.Message
                    stock_data(0).MessageID = vr.MessageID
                    stock_data(0).LagerNr = ""
                    stock_data(0).Kurzbezeichnung = ""
                End If
                Return stock_data
            Catch ex As System.Exception
                ReDim stock_data(0)
                stock_data(0).IsSuccessful = False
                stock_data(0).Message = ex.Message
                stock_data(0).MessageID = -1
                stock_data(0).LagerNr = ""
                stock_data(0).Kurzbezeichnung = ""
                Return stock_data
            Finally
                mydb.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Returns the item's keinLager flag. It returns False when no row matches, when the column
        ''' is NULL, or on any exception, because the catch block is empty. No right is checked
        ''' here.
        ''' </summary>
        Public Function CheckNoStockItem(ByVal ArtikelID As Integer) As Boolean
            Try
                Dim DataReader As OleDb.OleDbDataReader
                Dim SQL As String
                SQL = "SELECT keinLager FROM Artikel WHERE ID=" & Str(ArtikelID)
                DataReader = mydb.FillSqlDataReader(SQL)
                If DataReader.HasRows Then
                    Dim result As Boolean
                    DataReader.Read()
                    result = DataReader("keinLager")
                    DataReader.Close()
                    Return result
                End If
                DataReader.Close()
            Catch ex As System.Exception
            End Try
            Return False
        End Function
        Public Function UpdateSupplierPricelist(ByVal ArtikelID As Integer, ByVal LieferantenNr As Integer, ByVal EPreis As Double, ByVal User As String) As General.General_Response

            Dim SQL As String
            Dim response As New General.General_Response
            Try
                Dim DataReader As OleDb.OleDbDataReader
                Dim db_response As General.General_Response

                ' Whether a price-list row exists for this item and supplier pair decides between
                ' updating and inserting. The reader stays open until the end of the method.
                DataReader = mydb.FillSqlDataReader("SELECT * FROM Artikelpreisliste WHERE ArtikelID=" & Str(ArtikelID) & " AND LieferantenID=" & Str(LieferantenNr))
                If DataReader.HasRows Then
                    ' Update Pricelist position for this supplier
                    DataReader.Read()
                    ' Replace first turns the Double into text using the current culture. Under a
                    ' comma-decimal culture 12.5 becomes "12,5" and then "12.5", so SQL reads a
                    ' decimal point. Both Datum and the last-access time are set to now. Success
                    ' returns 655.
                    SQL = "UPDATE Artikelpreisliste SET LEK='" & Replace(EPreis, ",", ".") & "', Datum='" & Now.ToString("s") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now.ToString("s") & "' " &
                        "WHERE ArtikelID=" & Str(ArtikelID) & " AND LieferantenID=" & Str(LieferantenNr)
                    db_response = mydb.ExecuteSQL(SQL)
                    If db_response.IsSuccessful Then
                        response.IsSuccessful = True
                        response.Message = "Pricelist Position successfully updated"
                        response.MessageID = 655
                    Else
                        response.IsSuccessful = db_response.IsSuccessful
                        response.Message = db_response.Message
                        response.MessageID = db_response.MessageID
                    End If
                Else
                    ' Create Pricelist position for this supplier
                    SQL = "INSERT INTO Artikelpreisliste (ArtikelID, LieferantenID, LEK, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES (" &
                        "'" & ArtikelID & "', " &
                        "'" & LieferantenNr & "', " &
                        "'" & Replace(EPreis, ",", ".") & "', " &
                        "'" & Now.ToString("s") & "', " &
                        "'" & Replace(User, "'", "''") & "', " &
                        "'" & Now.ToString("s") & "')"
                    ' The insert uses the same price conversion and timestamps. Success returns
                    ' 654, and failures pass on ExecuteSQL's own response.
                    db_response = mydb.ExecuteSQL(SQL)
                    If db_response.IsSuccessful Then
                        response.IsSuccessful = True
                        response.Message = "Pricelist Position successfully created"
                        response.MessageID = 654
                    Else
                        response.IsSuccessful = db_response.IsSuccessful
                        response.Message = db_response.Message
                        response.MessageID = db_response.MessageID
                    End If
                End If
                ' The reader is closed after either branch, once the update or insert has run.
                DataReader.Close()
            Catch ex As Microsoft.Data.SqlClient.SqlException
                ' A SqlException gives -2 and any other exception gives -1. The initial New
                ' response is otherwise returned with whatever the branches set.
                response.IsSuccessful = False
                response.Message = ex.Message
                response.MessageID = -2
            Catch ex As System.Exception
                response.IsSuccessful = False
                response.Message = ex.Message
                response.MessageID = -1
            End Try
            Return response
        End Function
    End Class
End Class
