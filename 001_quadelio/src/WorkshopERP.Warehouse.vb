' Reads warehouse data for articles: stock per storage location, a valuation purchase price,
' storage positions and inventory lists. It also records counted inventory quantities. The two
' instance helpers that return bare numbers fall back to 0 when data is missing or an exception
' occurs. The list methods share one shape: check the user's right "frmArtikel" through
' Registration, query mydb, and return an array whose element 0 is a status header and whose
' elements 1..n hold one row each. Each Shared overload opens its own Database from a connection
' string, checks the web service permission with password and device ID, delegates to the matching
' instance method, and disposes that database in Finally. Status IDs are 663 for a filled list,
' 664 for an empty one, -2 for SqlException, -1 for any other exception, or whatever Registration
' reported on refusal.
Imports System.Data.OleDb
Imports Microsoft.Data.SqlClient

Partial Public Class WorkshopERP
    Partial Public Class Warehouse

#Region "Human readable functions"

        ''' <summary>
        ''' Returns the cell as Double, or 0 when the row's table has no such column or the cell
        ''' holds DBNull, so a view that lacks one of the numeric columns still maps without
        ''' throwing. AndAlso short-circuits, so the column lookup only runs once Contains has
        ''' confirmed the column exists; indexing a missing column would throw.
        ''' </summary>
        Private Shared Function GetDoubleValue(Row As DataRow, ColumnName As String) As Double
            If Row.Table.Columns.Contains(ColumnName) AndAlso Not IsDBNull(Row(ColumnName)) Then
                ' CType converts any numeric cell type, for example Decimal or Single, to Double;
                ' a non-numeric value would still throw here.
                Return CType(Row(ColumnName), Double)
            Else
                Return 0
            End If
        End Function

#End Region

        ''' <summary>
        ''' Reads the current stock quantity of one item at one storage location from
        ''' abfr_lagerbestand. The result is 0 when no row matches, and also when the query or the
        ''' conversion throws, because the Catch below has no body and Bestand keeps its default of
        ''' 0.
        ''' </summary>
        Public Function GetItemStock(ArtikelID As Integer, Lagerstelle As String) As Double

            Dim Bestand As Double
            Dim dbReader As OleDbDataReader

            Try
                ' Str of a positive integer adds a leading space, so Str(42) gives " 42", which
                ' the SQL parser ignores. If several rows match, only the first one read is used.
                dbReader = mydb.FillSqlDataReader("SELECT * FROM abfr_lagerbestand WHERE ArtikelID=" & Str(ArtikelID) & " AND Lagerstelle='" & EscapeSqlText(Lagerstelle) & "'")

                ' HasRows is checked before Read so that a missing row leaves Bestand at 0 instead
                ' of reading a field with no current row.
                If dbReader.HasRows Then
                    dbReader.Read()
                    Bestand = dbReader("Bestand")
                End If

            Catch
            End Try

            GetItemStock = Bestand

        End Function

        ''' <summary>
        ''' Returns the item's valuation purchase price. A nonzero stored BewertungsEk is returned
        ''' as is. When it is 0, a moving average price is rebuilt by replaying the item's priced
        ''' stock movements in date order. The result is 0 when the item is not found or when
        ''' anything throws.
        ''' </summary>
        Public Function GetItemBEK(ArtikelID As Integer) As Double

            Dim BEK As Double
            Dim dbReader As OleDbDataReader
            Dim MyTable As DataTable
            Dim Counter As Integer
            Dim BEKBestand As Double = 0
            Dim BEKSumme As Double = 0

            Try
                BEK = 0

                ' Only the first returned row is read; an unknown ID gives no rows, so BEK stays
                ' 0.
                dbReader = mydb.FillSqlDataReader("SELECT BewertungsEk FROM Artikel where ID=" & Str(ArtikelID))

                If dbReader.HasRows Then
                    dbReader.Read()

                    ' A stored price of exactly 0 is the signal to derive the price from the
                    ' movement history instead.
                    If dbReader("BewertungsEk") = 0 Then
                        ' ORDER BY Datum is essential, because each issue is valued at the average
                        ' in effect at that point in the sequence. Movements with a zero or
                        ' negative unit price are excluded completely, so their quantities affect
                        ' neither the running stock nor the value.
                        MyTable = mydb.FillDataTable("SELECT BewegArt, Menge, [E-Preis], Datum FROM Lagerbewegungen WHERE ArtikelID=" & Str(ArtikelID) & " AND [E-Preis]>0 ORDER BY Datum")
                        ' Counter runs 1..n while DataTable rows are 0-based, hence Counter - 1
                        ' throughout; an empty table skips the loop and leaves BEK at 0.
                        For Counter = 1 To MyTable.Rows.Count
                            Select Case MyTable.Rows(Counter - 1).Item("BewegArt")
                                ' Receipt movement types add the quantity to the stock and
                                ' quantity times unit price to the value, then recompute the
                                ' average. For example, 10 units at 2.00 give stock 10, value
                                ' 20.00, BEK 2.00; then 10 units at 3.00 give stock 20, value
                                ' 50.00, BEK 2.50.
                                Case LAGERZUGANG To LAGERZUGANGINVENTUR
                                    BEKBestand = General.Misc.Round(BEKBestand + MyTable.Rows(Counter - 1).Item("Menge"), 2)
                                    ' Format returns a string that is converted back to Double on
                                    ' assignment, so the running value is rounded to two decimals
                                    ' at every step rather than only at the end.
                                    BEKSumme = Format(BEKSumme + MyTable.Rows(Counter - 1).Item("Menge") * MyTable.Rows(Counter - 1).Item("E-Preis"), "0.00")
                                    ' The guard avoids division by zero; when the stock is back at
                                    ' exactly 0, BEK keeps the previous average.
                                    If BEKBestand <> 0 Then BEK = Format(BEKSumme / BEKBestand, "0.00")
                                ' Issue movement types lower the stock and revalue what remains at
                                ' the current average, so an issue never changes BEK itself.
                                ' Continuing the example, issuing 5 units from 20 at 2.50 leaves
                                ' stock 15 and value 37.50, and BEK stays 2.50.
                                Case LAGERABGANG To LAGERABGANGINVENTUR
                                    BEKBestand = General.Misc.Round(BEKBestand - MyTable.Rows(Counter - 1).Item("Menge"), 2)
                                    BEKSumme = Format(BEKBestand * BEK, "0.00")
                            End Select
                        Next Counter
                    Else
                        ' A nonzero stored valuation price overrides any history.
                        BEK = dbReader("BewertungsEk")
                    End If
                End If

            Catch ex As Exception
            End Try

            GetItemBEK = BEK

        End Function

        ''' <summary>
        ''' Lists the storage positions of one item: location, short name, bin, minimum quantity and
        ''' minimum order quantity. The user's right is checked first, and the query runs through
        ''' this instance's mydb.
        ''' </summary>
        Public Function GetItemStockPositions(ArtikelID As Integer, User As String) As ItemPosition_Response()

            Dim SqlSelect As String
            Dim MyResponse As General.General_Response
            Dim MyRegistration = New General.Registration(mydb)

                ' The query is built outside the Try; Str gives the ID a leading space, which SQL
                ' ignores.
                SqlSelect = "SELECT * FROM abfr_artikellagerstellen WHERE ArtikelID=" & Str(ArtikelID)

                Try
                    ' The right is checked before any query runs; on refusal, Registration's
                    ' message and ID are passed through as a single-element array.
                    MyResponse = MyRegistration.ValidateRight(User, "frmArtikel")

                    If MyResponse.IsSuccessful Then

                        Dim MyTable As DataTable = mydb.FillDataTable(SqlSelect)

                        If MyTable.Rows.Count > 0 Then

                            ' In VB, Dim a(n) creates n + 1 elements, 0..n, so 3 rows give 4
                            ' elements: the header at 0 and one element per row, where element k
                            ' holds table row k - 1.
                            Dim MyReturn(MyTable.Rows.Count) As ItemPosition_Response

                            ' The header carries the overall status and the row count. Its string
                            ' fields are set to "" rather than left as Nothing; its numeric fields
                            ' stay 0.
                            MyReturn(0).IsSuccessful = True
                            MyReturn(0).Message = "List successful - Rows:" & Str(MyTable.Rows.Count)
                            MyReturn(0).MessageID = 663
                            MyReturn(0).Lagerstelle = ""
                            MyReturn(0).Kurzbezeichnung = ""
                            MyReturn(0).Lagerplatz = ""

                            For Counter = 1 To MyTable.Rows.Count

                                MyReturn(Counter).IsSuccessful = True
                                MyReturn(Counter).Message = "List successful - Row:" & Str(Counter)
                                MyReturn(Counter).MessageID = 663
                                ' Index equals the element's position in the array, 1..n, so it is
                                ' never 0 for a data element.
                                MyReturn(Counter).Index = Counter
                                MyReturn(Counter).ArtikelID = CType(MyTable.Rows(Counter - 1).Item("ArtikelID"), Integer)
                                MyReturn(Counter).Lagerstelle = MyTable.Rows(Counter - 1).Item("Lagerstelle").ToString
                                MyReturn(Counter).Kurzbezeichnung = MyTable.Rows(Counter - 1).Item("Kurzbezeichnung").ToString
                                MyReturn(Counter).Lagerplatz = MyTable.Rows(Counter - 1).Item("Lagerplatz").ToString
                                ' CType throws on DBNull here. That exception reaches the generic
                                ' handler below, which replaces the whole list with a single error
                                ' element carrying ID -1.
                                MyReturn(Counter).Mindestmenge = CType(MyTable.Rows(Counter - 1).Item("Mindestmenge"), Double)
                                MyReturn(Counter).Mindestbestellmenge = CType(MyTable.Rows(Counter - 1).Item("Mindestbestellmenge"), Double)

                            Next

                            GetItemStockPositions = MyReturn

                        Else

                            ' Dim MyReturn(0) creates one element. An empty result is still a
                            ' success, but ID 664 instead of 663 lets callers tell it apart from a
                            ' filled list.
                            Dim MyReturn(0) As ItemPosition_Response
                            MyReturn(0).IsSuccessful = True
                            MyReturn(0).Message = "List successful - No records"
                            MyReturn(0).MessageID = 664
                            MyReturn(0).Lagerstelle = ""
                            MyReturn(0).Kurzbezeichnung = ""
                            MyReturn(0).Lagerplatz = ""

                            GetItemStockPositions = MyReturn

                        End If

                    Else
                        Dim MyReturn(0) As ItemPosition_Response
                        MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                        MyReturn(0).Message = MyResponse.Message
                        MyReturn(0).MessageID = MyResponse.MessageID
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Kurzbezeichnung = ""
                        MyReturn(0).Lagerplatz = ""

                        GetItemStockPositions = MyReturn
                    End If


                Catch sqlex As SqlException
                    ' SqlException is caught before the general Exception handler because VB uses
                    ' the first matching Catch; the two cases differ only in ID, -2 versus -1, and
                    ' both return the exception's message.
                    Dim MyReturn(0) As ItemPosition_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = sqlex.Message
                    MyReturn(0).MessageID = -2
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Kurzbezeichnung = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemStockPositions = MyReturn

                Catch ex As Exception
                    Dim MyReturn(0) As ItemPosition_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = ex.Message
                    MyReturn(0).MessageID = -1
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Kurzbezeichnung = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemStockPositions = MyReturn
                End Try
        End Function

        ''' <summary>
        ''' Web service entry point. It builds its own Database from the connection string and
        ''' checks user, password and device ID for "frmArtikel". It then delegates to the instance
        ''' method, which checks ValidateRight again for the same user.
        ''' </summary>
        Public Shared Function GetItemStockPositions(ConnectionString As String,
                                                        ArtikelID As Integer,
                                                        User As String,
                                                        Password As String,
                                                        DeviceID As String) As ItemPosition_Response()

            Dim MyDatabase = New General.Database(ConnectionString)
            Dim MyRegistration = New General.Registration(MyDatabase)
            ' The Warehouse is built over this same database, so the delegated query uses this
            ' connection and no other.
            Dim myWarehouse = New Warehouse(MyDatabase)
            Dim MyResponse As General.General_Response

            Try

                Try
                    MyResponse = MyRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                    If MyResponse.IsSuccessful Then
                        ' The instance method turns its own exceptions into error arrays, so the
                        ' Catch below mainly sees failures from the permission check or from
                        ' construction of the result.
                        GetItemStockPositions = myWarehouse.GetItemStockPositions(ArtikelID, User)
                    Else
                        Dim MyReturn(0) As ItemPosition_Response
                        MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                        MyReturn(0).Message = MyResponse.Message
                        MyReturn(0).MessageID = MyResponse.MessageID
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Kurzbezeichnung = ""
                        MyReturn(0).Lagerplatz = ""

                        GetItemStockPositions = MyReturn
                    End If

                Catch ex As Exception
                    ' Any exception here yields a single error element with ID -1; SqlException is
                    ' not separated out at this level.
                    Dim MyReturn(0) As ItemPosition_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = ex.Message
                    MyReturn(0).MessageID = -1
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Kurzbezeichnung = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemStockPositions = MyReturn
                End Try

            Finally
                ' Finally runs on every path, after the return value has been assigned, so the
                ' per-call database is always disposed.
                MyDatabase.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Returns the inventory list ordered by ArtikelID, for one item when ArtikelID is
        ''' positive, or for all items when it is 0 or negative. Each element combines item data,
        ''' location, booked movements and stock, and the counted quantity with its difference.
        ''' </summary>
        Public Function GetItemInventoryList(User As String, Optional ArtikelID As Integer = 0) As ItemInventory_Response()

            Dim SqlSelect As String
            Dim MyResponse As General.General_Response
            Dim MyRegistration = New General.Registration(mydb)

                If ArtikelID > 0 Then
                    ' Str adds a leading space to the ID; the ORDER BY has no effect on order here
                    ' except among several rows for that one item.
                    SqlSelect = "SELECT * FROM abfr_inventur WHERE ArtikelID=" & Str(ArtikelID) & " ORDER BY ArtikelID"
                Else
                    SqlSelect = "SELECT * FROM abfr_inventur ORDER BY ArtikelID"
                End If

                Try
                    MyResponse = MyRegistration.ValidateRight(User, "frmArtikel")

                    If MyResponse.IsSuccessful Then

                        Dim MyTable As DataTable = mydb.FillDataTable(SqlSelect)

                        If MyTable.Rows.Count > 0 Then

                            ' Same layout as the other lists: header at element 0, data rows at
                            ' 1..n.
                            Dim MyReturn(MyTable.Rows.Count) As ItemInventory_Response

                            MyReturn(0).IsSuccessful = True
                            MyReturn(0).Message = "List successful - Rows:" & Str(MyTable.Rows.Count)
                            MyReturn(0).MessageID = 663
                            MyReturn(0).Mengeneinheit = ""
                            MyReturn(0).Kategorie = ""
                            MyReturn(0).Lagerstelle = ""
                            MyReturn(0).Lagerplatz = ""

                            For Counter = 1 To MyTable.Rows.Count

                                MyReturn(Counter).IsSuccessful = True
                                MyReturn(Counter).Message = "List successful - Row:" & Str(Counter)
                                MyReturn(Counter).MessageID = 663
                                MyReturn(Counter).Index = Counter
                                MyReturn(Counter).ArtikelID = CType(MyTable.Rows(Counter - 1).Item("ArtikelID"), Integer)
                                ' ToString on DBNull returns an empty string, so text columns need
                                ' no null check; the numeric and date columns below are guarded
                                ' instead.
                                MyReturn(Counter).ArtikelNr = MyTable.Rows(Counter - 1).Item("ArtikelNr").ToString
                                MyReturn(Counter).Artikelbez = MyTable.Rows(Counter - 1).Item("Artikelbez").ToString
                                MyReturn(Counter).Mengeneinheit = MyTable.Rows(Counter - 1).Item("Mengeneinheit").ToString
                                MyReturn(Counter).Kategorie = MyTable.Rows(Counter - 1).Item("Kategorie").ToString
                                MyReturn(Counter).Lagerstelle = MyTable.Rows(Counter - 1).Item("Lagerstelle").ToString
                                MyReturn(Counter).Lagerplatz = MyTable.Rows(Counter - 1).Item("Lagerplatz").ToString
                                ' Each numeric or date column is assigned only when it is not
                                ' DBNull; otherwise that field keeps its type's default, 0 for
                                ' numbers and the default Date for Datum, so callers cannot tell a
                                ' null from a real 0.
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("tempBEK")) Then MyReturn(Counter).tempBEK = CType(MyTable.Rows(Counter - 1).Item("tempBEK"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("Zugang")) Then MyReturn(Counter).Zugang = CType(MyTable.Rows(Counter - 1).Item("Zugang"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("Abgang")) Then MyReturn(Counter).Abgang = CType(MyTable.Rows(Counter - 1).Item("Abgang"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("Bestand")) Then MyReturn(Counter).Bestand = CType(MyTable.Rows(Counter - 1).Item("Bestand"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("IstBestand")) Then MyReturn(Counter).IstBestand = CType(MyTable.Rows(Counter - 1).Item("IstBestand"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("Differenz")) Then MyReturn(Counter).Differenz = CType(MyTable.Rows(Counter - 1).Item("Differenz"), Double)
                                If Not IsDBNull(MyTable.Rows(Counter - 1).Item("Datum")) Then MyReturn(Counter).Datum = CType(MyTable.Rows(Counter - 1).Item("Datum"), Date)
                            Next

                            GetItemInventoryList = MyReturn

                        Else

                            Dim MyReturn(0) As ItemInventory_Response
                            MyReturn(0).IsSuccessful = True
                            MyReturn(0).Message = "List successful - No records"
                            MyReturn(0).MessageID = 664
                            MyReturn(0).Mengeneinheit = ""
                            MyReturn(0).Kategorie = ""
                            MyReturn(0).Lagerstelle = ""
                            MyReturn(0).Lagerplatz = ""

                            GetItemInventoryList = MyReturn

                        End If

                    Else
                        Dim MyReturn(0) As ItemInventory_Response
                        MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                        MyReturn(0).Message = MyResponse.Message
                        MyReturn(0).MessageID = MyResponse.MessageID
                        MyReturn(0).Mengeneinheit = ""
                        MyReturn(0).Kategorie = ""
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Lagerplatz = ""

                        GetItemInventoryList = MyReturn
                    End If


                Catch sqlex As SqlException
                    Dim MyReturn(0) As ItemInventory_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = sqlex.Message
                    MyReturn(0).MessageID = -2
                    MyReturn(0).Mengeneinheit = ""
                    MyReturn(0).Kategorie = ""
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemInventoryList = MyReturn

                Catch ex As Exception
                    Dim MyReturn(0) As ItemInventory_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = ex.Message
                    MyReturn(0).MessageID = -1
                    MyReturn(0).Mengeneinheit = ""
                    MyReturn(0).Kategorie = ""
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemInventoryList = MyReturn
                End Try
        End Function

        ''' <summary>
        ''' Web service overload with the same flow as the storage position overload: permission
        ''' check with password and device, delegation, and disposal in Finally. ArtikelID defaults
        ''' to 0, which lists all items.
        ''' </summary>
        Public Shared Function GetItemInventoryList(ConnectionString As String,
                                            User As String,
                                            Password As String,
                                            DeviceID As String,
                                            Optional ArtikelID As Integer = 0) As ItemInventory_Response()

            Dim MyDatabase = New General.Database(ConnectionString)
            Dim MyRegistration = New General.Registration(MyDatabase)
            Dim myWarehouse = New Warehouse(MyDatabase)
            Dim MyResponse As General.General_Response

            Try

                Try
                    MyResponse = MyRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                    If MyResponse.IsSuccessful Then
                        GetItemInventoryList = myWarehouse.GetItemInventoryList(User, ArtikelID)
                    Else
                        Dim MyReturn(0) As ItemInventory_Response
                        MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                        MyReturn(0).Message = MyResponse.Message
                        MyReturn(0).MessageID = MyResponse.MessageID
                        MyReturn(0).Mengeneinheit = ""
                        MyReturn(0).Kategorie = ""
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Lagerplatz = ""

                        GetItemInventoryList = MyReturn
                    End If

                Catch ex As Exception
                    Dim MyReturn(0) As ItemInventory_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = ex.Message
                    MyReturn(0).MessageID = -1
                    MyReturn(0).Mengeneinheit = ""
                    MyReturn(0).Kategorie = ""
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Lagerplatz = ""

                    GetItemInventoryList = MyReturn
                End Try

            Finally
                MyDatabase.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Lists stock per item and location from abfr_lagerbestand, optionally filtered by item,
        ''' by location or by both. Unlike the other lists, the query is built inside the Try. All
        ''' fields are mapped through helpers, and the numeric ones tolerate missing columns and
        ''' nulls by yielding 0.
        ''' </summary>
        Public Function GetStockInventoryList(User As String,
                                              Optional ArtikelID As Integer = 0,
                                              Optional Lagerstelle As String = "") As StockInventory_Response()

            Dim SqlSelect As String
            Dim SqlWhere As String = ""
            Dim MyResponse As General.General_Response
            Dim MyRegistration = New General.Registration(mydb)

            Try
                SqlSelect = "SELECT * FROM abfr_lagerbestand"
                ' For example, ArtikelID 5 with Lagerstelle "A" builds "SELECT * FROM
                ' abfr_lagerbestand WHERE ArtikelID= 5 AND Lagerstelle='A' ORDER BY ArtikelNr,
                ' Lagerstelle". With neither filter set, the whole view is returned.
                If ArtikelID > 0 Then SqlWhere = "ArtikelID=" & Str(ArtikelID)
                If Lagerstelle <> "" Then
                    ' " AND " is inserted only when the item filter is already present, so a
                    ' location-only filter starts the WHERE clause directly.
                    If SqlWhere <> "" Then
                        SqlWhere = SqlWhere & " AND "
                    End If
                    SqlWhere = SqlWhere & "Lagerstelle='" & EscapeSqlText(Lagerstelle) & "'"
                End If
                If SqlWhere <> "" Then
                    SqlSelect = SqlSelect & " WHERE " & SqlWhere
                End If

                ' ORDER BY is appended last so that it always follows any WHERE clause.
                SqlSelect = SqlSelect & " ORDER BY ArtikelNr, Lagerstelle"

                ' Errors from the permission check and from the query share the same handlers.
                MyResponse = MyRegistration.ValidateRight(User, "frmArtikel")

                If MyResponse.IsSuccessful Then

                    Dim MyTable As DataTable = mydb.FillDataTable(SqlSelect)

                    If MyTable.Rows.Count > 0 Then

                        ' Header at element 0 plus one element per row, as in the other lists.
                        Dim MyReturn(MyTable.Rows.Count) As StockInventory_Response

                        MyReturn(0).IsSuccessful = True
                        MyReturn(0).Message = "List successful - Rows:" & Str(MyTable.Rows.Count)
                        MyReturn(0).MessageID = 663
                        MyReturn(0).Mengeneinheit = ""
                        MyReturn(0).Kategorie = ""
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Lagerplatz = ""

                        For Counter = 1 To MyTable.Rows.Count

                            MyReturn(Counter).IsSuccessful = True
                            MyReturn(Counter).Message = "List successful - Row:" & Str(Counter)
                            MyReturn(Counter).MessageID = 663
                            MyReturn(Counter).Index = Counter
                            MyReturn(Counter).ArtikelID = GetIntegerValue(MyTable.Rows(Counter - 1), "ArtikelID")
                            MyReturn(Counter).ArtikelNr = GetStringValue(MyTable.Rows(Counter - 1), "ArtikelNr")
                            MyReturn(Counter).Artikelbez = GetStringValue(MyTable.Rows(Counter - 1), "Artikelbez")
                            MyReturn(Counter).Mengeneinheit = GetStringValue(MyTable.Rows(Counter - 1), "Mengeneinheit")
                            MyReturn(Counter).Kategorie = GetStringValue(MyTable.Rows(Counter - 1), "Kategorie")
                            MyReturn(Counter).Lagerstelle = GetStringValue(MyTable.Rows(Counter - 1), "Lagerstelle")
                            MyReturn(Counter).Lagerplatz = GetStringValue(MyTable.Rows(Counter - 1), "Lagerplatz")
                            ' GetDoubleValue returns 0 for an absent column or a null cell, so
                            ' these four fields are always set and never throw for those reasons.
                            MyReturn(Counter).tempBEK = GetDoubleValue(MyTable.Rows(Counter - 1), "tempBEK")
                            MyReturn(Counter).Zugang = GetDoubleValue(MyTable.Rows(Counter - 1), "Zugang")
                            MyReturn(Counter).Abgang = GetDoubleValue(MyTable.Rows(Counter - 1), "Abgang")
                            MyReturn(Counter).Bestand = GetDoubleValue(MyTable.Rows(Counter - 1), "Bestand")
                        Next

                        GetStockInventoryList = MyReturn

                    Else

                        Dim MyReturn(0) As StockInventory_Response
                        MyReturn(0).IsSuccessful = True
                        MyReturn(0).Message = "List successful - No records"
                        MyReturn(0).MessageID = 664
                        MyReturn(0).Mengeneinheit = ""
                        MyReturn(0).Kategorie = ""
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Lagerplatz = ""

                        GetStockInventoryList = MyReturn

                    End If

                Else
                    Dim MyReturn(0) As StockInventory_Response
                    MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                    MyReturn(0).Message = MyResponse.Message
                    MyReturn(0).MessageID = MyResponse.MessageID
                    MyReturn(0).Mengeneinheit = ""
                    MyReturn(0).Kategorie = ""
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Lagerplatz = ""

                    GetStockInventoryList = MyReturn
                End If


            Catch sqlex As SqlException
                Dim MyReturn(0) As StockInventory_Response
                MyReturn(0).IsSuccessful = False
                MyReturn(0).Message = sqlex.Message
                MyReturn(0).MessageID = -2
                MyReturn(0).Mengeneinheit = ""
                MyReturn(0).Kategorie = ""
                MyReturn(0).Lagerstelle = ""
                MyReturn(0).Lagerplatz = ""

                GetStockInventoryList = MyReturn

            Catch ex As Exception
                Dim MyReturn(0) As StockInventory_Response
                MyReturn(0).IsSuccessful = False
                MyReturn(0).Message = ex.Message
                MyReturn(0).MessageID = -1
                MyReturn(0).Mengeneinheit = ""
                MyReturn(0).Kategorie = ""
                MyReturn(0).Lagerstelle = ""
                MyReturn(0).Lagerplatz = ""

                GetStockInventoryList = MyReturn

            End Try
        End Function

        ''' <summary>
        ''' Web service overload: it checks the permission with password and device ID, passes both
        ''' optional filters unchanged to the instance method, and disposes its database in Finally.
        ''' </summary>
        Public Shared Function GetStockInventoryList(ConnectionString As String,
                                                        User As String,
                                                        Password As String,
                                                        DeviceID As String,
                                                        Optional ArtikelID As Integer = 0,
                                                        Optional Lagerstelle As String = "") As StockInventory_Response()

            Dim MyDatabase = New General.Database(ConnectionString)
            Dim MyRegistration = New General.Registration(MyDatabase)
            Dim myWarehouse = New Warehouse(MyDatabase)
            Dim MyResponse As General.General_Response

            Try

                Try
                    MyResponse = MyRegistration.ValidateWebservicePermission(User, Password, "frmArtikel", DeviceID)

                    If MyResponse.IsSuccessful Then
                        ' Empty Lagerstelle and ArtikelID 0 pass through as "no filter", so the
                        ' instance method returns the whole view.
                        GetStockInventoryList = myWarehouse.GetStockInventoryList(User, ArtikelID, Lagerstelle)
                    Else
                        Dim MyReturn(0) As StockInventory_Response
                        MyReturn(0).IsSuccessful = MyResponse.IsSuccessful
                        MyReturn(0).Message = MyResponse.Message
                        MyReturn(0).MessageID = MyResponse.MessageID
                        MyReturn(0).Mengeneinheit = ""
                        MyReturn(0).Kategorie = ""
                        MyReturn(0).Lagerstelle = ""
                        MyReturn(0).Lagerplatz = ""

                        GetStockInventoryList = MyReturn
                    End If

                Catch ex As Exception
                    Dim MyReturn(0) As StockInventory_Response
                    MyReturn(0).IsSuccessful = False
                    MyReturn(0).Message = ex.Message
                    MyReturn(0).MessageID = -1
                    MyReturn(0).Mengeneinheit = ""
                    MyReturn(0).Kategorie = ""
                    MyReturn(0).Lagerstelle = ""
                    MyReturn(0).Lagerplatz = ""

                    GetStockInventoryList = MyReturn
                End Try

            Finally
                MyDatabase.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Records one counted quantity for an item at a location. It only inserts; no check for an
        ''' existing count for the same item, location or date is made here.
        ''' </summary>
        Public Function CreateInventoryPosition(ArtikelID As Integer,
                                                Lagerstelle As String,
                                                IstBestand As Double,
                                                Datum As Date,
                                                User As String) As General.Database.Insert_Response

            Dim SqlInsertCommand As String
            Dim MyReturn As New General.Database.Insert_Response
            Dim MyResponse As General.General_Response
            ' Registration uses this instance's database, so the right is checked against the same
            ' data source that receives the insert.
            Dim MyRegistration = New General.Registration(mydb)

            Try
                MyResponse = MyRegistration.ValidateRight(User, "frmArtikel")

                If MyResponse.IsSuccessful Then

                    ' Every value, including the numeric ArtikelID and IstBestand, is written as a
                    ' quoted literal, leaving conversion to the column types to the database. The
                    ' Integer is concatenated without Str, so it gets no leading space.
                    SqlInsertCommand = "INSERT INTO Inventurliste (ArtikelID, Lagerstelle, IstBestand, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES (" &
                                   "'" & ArtikelID & "', " &
                                   "'" & EscapeSqlText(Lagerstelle) & "', " &
                                   "'" & Replace(IstBestand, ",", ".") & "', " &
                                   "'" & Datum.ToString("s") & "', " &
                                   "'" & EscapeSqlText(User) & "', " &
                                   "'" & Now().ToString("s") & "')"

                    ' The insert runs only after the right check succeeds. ExecuteSQL reports
                    ' through a response object; on failure, its message and ID are passed through
                    ' unchanged.
                    MyResponse = mydb.ExecuteSQL(SqlInsertCommand)
                    If MyResponse.IsSuccessful Then
                        MyReturn.IsSuccessful = True
                        MyReturn.Message = "Position successfully created"
                        ' ID 660 marks a successful insert; the response carries no new record
                        ' key.
                        MyReturn.MessageID = 660
                    Else
                        MyReturn.IsSuccessful = MyResponse.IsSuccessful
                        MyReturn.Message = MyResponse.Message
                        MyReturn.MessageID = MyResponse.MessageID
                    End If

                Else
                    MyReturn.IsSuccessful = MyResponse.IsSuccessful
                    MyReturn.Message = MyResponse.Message
                    MyReturn.MessageID = MyResponse.MessageID
                End If

            Catch sqlex As SqlException
                ' An SqlException gets -2 and any other exception -1, the same scheme the list
                ' methods use.
                MyReturn.IsSuccessful = False
                MyReturn.Message = sqlex.Message
                MyReturn.MessageID = -2

            Catch ex As Exception
                MyReturn.IsSuccessful = False
                MyReturn.Message = ex.Message
                MyReturn.MessageID = -1
            End Try

            ' The result is assigned after the Try, so every path returns MyReturn with
            ' IsSuccessful, Message and MessageID set by exactly one branch.
            CreateInventoryPosition = MyReturn

        End Function

    End Class

End Class
