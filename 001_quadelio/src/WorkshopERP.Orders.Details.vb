' Serves work orders to web-service callers: each Shared entry point opens a General.Database from
' the connection string, checks the caller's web-service permission for a form name and device,
' and only then hands that database to a WorkshopERP.Orders instance whose instance method of the
' same name does the work. The instance methods check the user's right again with ValidateRight
' before reading abfr_waliste or writing a document file and its WerkstattauftragDokumente row.
' Denied rights, missing rows and caught exceptions all come back as response values with
' IsSuccessful, Message and MessageID instead of as thrown exceptions. Each Shared method disposes
' its database in Finally, so the Orders instance it creates is only usable until that call
' returns.
Imports Microsoft.Data.SqlClient
Imports quadelio.WorkshopERP.Orders
Imports System.Text.Json


Partial Public Class WorkshopERP

    Partial Public Class Orders
        ''' <summary>
        ''' Each instance keeps the database it was given; the instance methods below query it,
        ''' and whoever opened it disposes it.
        ''' </summary>
        Private mydb As General.Database

        ''' <summary>
        ''' Web-service entry for the order list. ListOpen, ListClosed, KFZNr and KundenNr are
        ''' passed unchanged to the instance GetList, so omitting them sends False and 0 to it.
        ''' </summary>
        Public Shared Function GetList(ConnectionString As String, SortByField As String, User As String, Password As String, DeviceID As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0, Optional KundenNr As Integer = 0) As Order_Response()
            ' This local mydb shadows the field. It is the database handed to the Registration
            ' check and the Orders instance, and it is disposed in Finally once the list has been
            ' built.
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myOrder As New WorkshopERP.Orders(mydb)
            Try
                ' The check covers User, Password and DeviceID together for form
                ' "frmWerkstattauftrag". The instance GetList is only reached when it reports
                ' IsSuccessful.
                Dim Response As General.General_Response = myRegistration.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If Response.IsSuccessful = True Then
                    Return myOrder.GetList(SortByField, User, ListOpen, ListClosed, KFZNr, KundenNr)
                Else
                    ' On refusal the result is an array with one element that carries the
                    ' permission status, so callers always get a non-empty array and must test
                    ' element 0's IsSuccessful before treating it as an order.
                    Dim myOrderResponse(0) As Order_Response
                    myOrderResponse(0).IsSuccessful = Response.IsSuccessful
                    myOrderResponse(0).Message = Response.Message
                    myOrderResponse(0).MessageID = Response.MessageID
                    ' Each string field is set to an empty string instead of being left as
                    ' Nothing, so a refused response has the same string shape as a real order.
                    ' Numeric, date and boolean fields keep their defaults.
                    myOrderResponse(0).Kennzeichen = ""
                    myOrderResponse(0).Hersteller = ""
                    myOrderResponse(0).Modell = ""
                    myOrderResponse(0).FahrgestellNr = ""
                    myOrderResponse(0).Fahrzeugart = ""
                    myOrderResponse(0).WANr = ""
                    myOrderResponse(0).WABez = ""
                    myOrderResponse(0).LauflFormat = ""
                    myOrderResponse(0).Auftragsart = ""
                    myOrderResponse(0).PersonalName = ""
                    myOrderResponse(0).freiesKennzeichen = ""
                    myOrderResponse(0).freieZulassung = ""
                    myOrderResponse(0).freieFahrgestellNr = ""
                    myOrderResponse(0).DebitorNr = ""
                    myOrderResponse(0).Firma = ""
                    myOrderResponse(0).TerminGUID = ""
                    myOrderResponse(0).Standort = ""
                    myOrderResponse(0).Freifeld0 = ""
                    myOrderResponse(0).Freifeld1 = ""
                    myOrderResponse(0).Freifeld2 = ""
                    myOrderResponse(0).Freifeld3 = ""
                    myOrderResponse(0).Freifeld4 = ""
                    myOrderResponse(0).Freifeld5 = ""
                    myOrderResponse(0).Freifeld6 = ""
                    myOrderResponse(0).Freifeld7 = ""
                    myOrderResponse(0).Freifeld8 = ""
                    myOrderResponse(0).Freifeld9 = ""
                    myOrderResponse(0).Freifeld10 = ""
                    myOrderResponse(0).Freifeld11 = ""
                    myOrderResponse(0).Freifeld12 = ""
                    myOrderResponse(0).Freifeld13 = ""
                    myOrderResponse(0).Freifeld14 = ""
                    myOrderResponse(0).Freifeld15 = ""
                    myOrderResponse(0).Freifeld16 = ""
                    myOrderResponse(0).Freifeld17 = ""
                    myOrderResponse(0).Freifeld18 = ""
                    myOrderResponse(0).Freifeld19 = ""
                    Return myOrderResponse
                End If
            Catch ex As Exception
                ' Any exception, including one thrown from the instance GetList, yields the same
                ' one-element array, with the exception text as Message and MessageID -1.
                Dim myOrderResponse(0) As Order_Response
                myOrderResponse(0).IsSuccessful = False
                myOrderResponse(0).Message = ex.Message
                myOrderResponse(0).MessageID = -1
                myOrderResponse(0).Kennzeichen = ""
                myOrderResponse(0).Hersteller = ""
                myOrderResponse(0).Modell = ""
                myOrderResponse(0).FahrgestellNr = ""
                myOrderResponse(0).Fahrzeugart = ""
                myOrderResponse(0).WANr = ""
                myOrderResponse(0).WABez = ""
                myOrderResponse(0).LauflFormat = ""
                myOrderResponse(0).Auftragsart = ""
                myOrderResponse(0).PersonalName = ""
                myOrderResponse(0).freiesKennzeichen = ""
                myOrderResponse(0).freieZulassung = ""
                myOrderResponse(0).freieFahrgestellNr = ""
                myOrderResponse(0).DebitorNr = ""
                myOrderResponse(0).Firma = ""
                myOrderResponse(0).TerminGUID = ""
                myOrderResponse(0).Standort = ""
                myOrderResponse(0).Freifeld0 = ""
                myOrderResponse(0).Freifeld1 = ""
                myOrderResponse(0).Freifeld2 = ""
                myOrderResponse(0).Freifeld3 = ""
                myOrderResponse(0).Freifeld4 = ""
                myOrderResponse(0).Freifeld5 = ""
                myOrderResponse(0).Freifeld6 = ""
                myOrderResponse(0).Freifeld7 = ""
                myOrderResponse(0).Freifeld8 = ""
                myOrderResponse(0).Freifeld9 = ""
                myOrderResponse(0).Freifeld10 = ""
                myOrderResponse(0).Freifeld11 = ""
                myOrderResponse(0).Freifeld12 = ""
                myOrderResponse(0).Freifeld13 = ""
                myOrderResponse(0).Freifeld14 = ""
                myOrderResponse(0).Freifeld15 = ""
                myOrderResponse(0).Freifeld16 = ""
                myOrderResponse(0).Freifeld17 = ""
                myOrderResponse(0).Freifeld18 = ""
                myOrderResponse(0).Freifeld19 = ""
                Return myOrderResponse
            Finally
                ' Finally runs after the Return value above has been computed, so the instance
                ' GetList has finished with the database before it is disposed.
                mydb.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Reads one order by its ID through the database held by this instance. It checks the
        ''' user's right on "frmWerkstattauftrag" itself, so a direct caller is checked too, and a
        ''' caller coming through the Shared overload passes two checks.
        ''' </summary>
        Public Function GetDetails(ID As Integer, User As String) As WorkshopERP.Orders.Order_Response
            Dim myRegistration As New General.Registration(mydb)
            Dim myOrder As New WorkshopERP.Orders.Order_Response
            Try
                Dim myResponse As General.General_Response = myRegistration.ValidateRight(User, "frmWerkstattauftrag")
                If myResponse.IsSuccessful = True Then

                    ' ID is an Integer, so the concatenated WHERE clause can only hold a number.
                    ' If several rows match, only the first one is read.
                    Dim RS As System.Data.OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT * FROM abfr_waliste WHERE ID=" & ID)
                    If RS.HasRows = True Then
                        RS.Read()
                        myOrder.IsSuccessful = True
                        ' Str puts a leading space before a non-negative number, so ID 42 gives
                        ' "Data set found for order 42", while -42 gives "...order-42" with no
                        ' space.
                        myOrder.Message = "Data set found for order" & Str(ID)
                        myOrder.MessageID = 615
                        myOrder.WAID = RS("ID")
                        ' Columns that may be NULL are copied only when they are not DBNull, and
                        ' the field otherwise keeps its default. Text columns use ToString, which
                        ' turns DBNull into an empty string.
                        If IsDBNull(RS("KFZNr")) = False Then myOrder.KFZNr = RS("KFZNr")
                        myOrder.Kennzeichen = RS("Kennzeichen").ToString
                        myOrder.Hersteller = RS("Hersteller").ToString
                        ' From here on some column names differ from field names: Modell comes
                        ' from Typ, Fahrzeugart from Kostenträger, Verkauf from Exportiert and
                        ' PersonalName from FahrerName.
                        myOrder.Modell = RS("Typ").ToString
                        myOrder.FahrgestellNr = RS("FahrgestellNr").ToString
                        If IsDBNull(RS("Zulassung")) = False Then myOrder.Zulassung = RS("Zulassung")
                        myOrder.Fahrzeugart = RS("Kostenträger").ToString
                        myOrder.WANr = RS("WANr").ToString
                        myOrder.WABez = RS("WABez").ToString
                        ' Kilometerstand and the other values assigned without an IsDBNull test
                        ' are expected to be non-null. If a NULL here makes the field conversion
                        ' throw, the general catch answers with MessageID -1 and no order data.
                        myOrder.Kilometerstand = RS("Kilometerstand")
                        myOrder.LauflEinheit = RS("LauflEinheit")
                        myOrder.Fahrleistung = RS("Fahrleistung")
                        myOrder.LauflFormat = RS("LauflFormat").ToString
                        myOrder.Datum = RS("Datum")
                        myOrder.Zeitvorgabe = RS("Zeitvorgabe")
                        myOrder.Auftragsart = RS("Auftragsart").ToString
                        myOrder.Erledigt = RS("Erledigt")
                        myOrder.Fremdauftrag = RS("Fremdauftrag")
                        myOrder.Verkauf = RS("Exportiert")
                        myOrder.PersonalID = RS("PersonalID")
                        myOrder.PersonalName = RS("FahrerName").ToString
                        myOrder.freiesKennzeichen = RS("freiesKennzeichen").ToString
                        myOrder.freieZulassung = RS("freieZulassung").ToString
                        myOrder.freieFahrgestellNr = RS("freieFahrgestellNr").ToString
                        If IsDBNull(RS("Aktuell")) = False Then myOrder.Aktuell = RS("Aktuell")
                        If IsDBNull(RS("Fremdfahrzeug")) = False Then myOrder.Fremdfahrzeug = RS("Fremdfahrzeug")
                        myOrder.Summe = RS("Summe")
                        If IsDBNull(RS("KundenNr")) = False Then myOrder.KundenNr = RS("KundenNr")
                        If IsDBNull(RS("WAKundenNr")) = False Then myOrder.WAKundenNr = RS("WAKundenNr")
                        myOrder.DebitorNr = RS("DebitorNr").ToString
                        myOrder.Firma = RS("Firma").ToString
                        If IsDBNull(RS("TerminVon")) = False Then myOrder.TerminVon = RS("TerminVon")
                        If IsDBNull(RS("TerminBis")) = False Then myOrder.TerminBis = RS("TerminBis")
                        myOrder.Gebucht = RS("Gebucht")
                        myOrder.TerminGUID = RS("TerminGUID").ToString
                        myOrder.Standort = RS("Standort").ToString
                        myOrder.Freifeld0 = RS("Freifeld0").ToString
                        myOrder.Freifeld1 = RS("Freifeld1").ToString
                        myOrder.Freifeld2 = RS("Freifeld2").ToString
                        myOrder.Freifeld3 = RS("Freifeld3").ToString
                        myOrder.Freifeld4 = RS("Freifeld4").ToString
                        myOrder.Freifeld5 = RS("Freifeld5").ToString
                        myOrder.Freifeld6 = RS("Freifeld6").ToString
                        myOrder.Freifeld7 = RS("Freifeld7").ToString
                        myOrder.Freifeld8 = RS("Freifeld8").ToString
                        myOrder.Freifeld9 = RS("Freifeld9").ToString
                        myOrder.Freifeld10 = RS("Freifeld10").ToString
                        myOrder.Freifeld11 = RS("Freifeld11").ToString
                        myOrder.Freifeld12 = RS("Freifeld12").ToString
                        myOrder.Freifeld13 = RS("Freifeld13").ToString
                        myOrder.Freifeld14 = RS("Freifeld14").ToString
                        myOrder.Freifeld15 = RS("Freifeld15").ToString
                        myOrder.Freifeld16 = RS("Freifeld16").ToString
                        myOrder.Freifeld17 = RS("Freifeld17").ToString
                        myOrder.Freifeld18 = RS("Freifeld18").ToString
                        myOrder.Freifeld19 = RS("Freifeld19").ToString
                        ' Freifeld20 to Freifeld29 are copied only when they are non-null. Unlike
                        ' Freifeld0 to Freifeld19, they are not among the fields blanked on the
                        ' failure paths.
                        If IsDBNull(RS("Freifeld20")) = False Then myOrder.Freifeld20 = RS("Freifeld20")
                        If IsDBNull(RS("Freifeld21")) = False Then myOrder.Freifeld21 = RS("Freifeld21")
                        If IsDBNull(RS("Freifeld22")) = False Then myOrder.Freifeld22 = RS("Freifeld22")
                        If IsDBNull(RS("Freifeld23")) = False Then myOrder.Freifeld23 = RS("Freifeld23")
                        If IsDBNull(RS("Freifeld24")) = False Then myOrder.Freifeld24 = RS("Freifeld24")
                        If IsDBNull(RS("Freifeld25")) = False Then myOrder.Freifeld25 = RS("Freifeld25")
                        If IsDBNull(RS("Freifeld26")) = False Then myOrder.Freifeld26 = RS("Freifeld26")
                        If IsDBNull(RS("Freifeld27")) = False Then myOrder.Freifeld27 = RS("Freifeld27")
                        If IsDBNull(RS("Freifeld28")) = False Then myOrder.Freifeld28 = RS("Freifeld28")
                        If IsDBNull(RS("Freifeld29")) = False Then myOrder.Freifeld29 = RS("Freifeld29")
                    Else
                        ' No matching row gives MessageID 616, with the same blank string fields
                        ' as the other failure paths, so a caller can tell "not found" apart from
                        ' a refused right.
                        myOrder.IsSuccessful = False
                        myOrder.Message = "No data set found for order" & Str(ID)
                        myOrder.MessageID = 616
                        myOrder.Kennzeichen = ""
                        myOrder.Hersteller = ""
                        myOrder.Modell = ""
                        myOrder.FahrgestellNr = ""
                        myOrder.Fahrzeugart = ""
                        myOrder.WANr = ""
                        myOrder.WABez = ""
                        myOrder.LauflFormat = ""
                        myOrder.Auftragsart = ""
                        myOrder.PersonalName = ""
                        myOrder.freiesKennzeichen = ""
                        myOrder.freieZulassung = ""
                        myOrder.freieFahrgestellNr = ""
                        myOrder.DebitorNr = ""
                        myOrder.Firma = ""
                        myOrder.TerminGUID = ""
                        myOrder.Standort = ""
                        myOrder.Freifeld0 = ""
                        myOrder.Freifeld1 = ""
                        myOrder.Freifeld2 = ""
                        myOrder.Freifeld3 = ""
                        myOrder.Freifeld4 = ""
                        myOrder.Freifeld5 = ""
                        myOrder.Freifeld6 = ""
                        myOrder.Freifeld7 = ""
                        myOrder.Freifeld8 = ""
                        myOrder.Freifeld9 = ""
                        myOrder.Freifeld10 = ""
                        myOrder.Freifeld11 = ""
                        myOrder.Freifeld12 = ""
                        myOrder.Freifeld13 = ""
                        myOrder.Freifeld14 = ""
                        myOrder.Freifeld15 = ""
                        myOrder.Freifeld16 = ""
                        myOrder.Freifeld17 = ""
                        myOrder.Freifeld18 = ""
                        myOrder.Freifeld19 = ""
                    End If
                Else
                    ' A refused right passes ValidateRight's own status and message through
                    ' unchanged.
                    myOrder.IsSuccessful = myResponse.IsSuccessful
                    myOrder.Message = myResponse.Message
                    myOrder.MessageID = myResponse.MessageID
                    myOrder.Kennzeichen = ""
                    myOrder.Hersteller = ""
                    myOrder.Modell = ""
                    myOrder.FahrgestellNr = ""
                    myOrder.Fahrzeugart = ""
                    myOrder.WANr = ""
                    myOrder.WABez = ""
                    myOrder.LauflFormat = ""
                    myOrder.Auftragsart = ""
                    myOrder.PersonalName = ""
                    myOrder.freiesKennzeichen = ""
                    myOrder.freieZulassung = ""
                    myOrder.freieFahrgestellNr = ""
                    myOrder.DebitorNr = ""
                    myOrder.Firma = ""
                    myOrder.TerminGUID = ""
                    myOrder.Standort = ""
                    myOrder.Freifeld0 = ""
                    myOrder.Freifeld1 = ""
                    myOrder.Freifeld2 = ""
                    myOrder.Freifeld3 = ""
                    myOrder.Freifeld4 = ""
                    myOrder.Freifeld5 = ""
                    myOrder.Freifeld6 = ""
                    myOrder.Freifeld7 = ""
                    myOrder.Freifeld8 = ""
                    myOrder.Freifeld9 = ""
                    myOrder.Freifeld10 = ""
                    myOrder.Freifeld11 = ""
                    myOrder.Freifeld12 = ""
                    myOrder.Freifeld13 = ""
                    myOrder.Freifeld14 = ""
                    myOrder.Freifeld15 = ""
                    myOrder.Freifeld16 = ""
                    myOrder.Freifeld17 = ""
                    myOrder.Freifeld18 = ""
                    myOrder.Freifeld19 = ""
                End If
                Return myOrder
            Catch ex As SqlException
                myOrder.IsSuccessful = False
                myOrder.Message = ex.Message
                myOrder.MessageID = -2
                myOrder.Kennzeichen = ""
                myOrder.Hersteller = ""
                myOrder.Modell = ""
                myOrder.FahrgestellNr = ""
                myOrder.Fahrzeugart = ""
                myOrder.WANr = ""
                myOrder.WABez = ""
                myOrder.LauflFormat = ""
                myOrder.Auftragsart = ""
                myOrder.PersonalName = ""
                myOrder.freiesKennzeichen = ""
                myOrder.freieZulassung = ""
                myOrder.freieFahrgestellNr = ""
                myOrder.DebitorNr = ""
                myOrder.Firma = ""
                myOrder.TerminGUID = ""
                myOrder.Standort = ""
                myOrder.Freifeld0 = ""
                myOrder.Freifeld1 = ""
                myOrder.Freifeld2 = ""
                myOrder.Freifeld3 = ""
                myOrder.Freifeld4 = ""
                myOrder.Freifeld5 = ""
                myOrder.Freifeld6 = ""
                myOrder.Freifeld7 = ""
                myOrder.Freifeld8 = ""
                myOrder.Freifeld9 = ""
                myOrder.Freifeld10 = ""
                myOrder.Freifeld11 = ""
                myOrder.Freifeld12 = ""
                myOrder.Freifeld13 = ""
                myOrder.Freifeld14 = ""
                myOrder.Freifeld15 = ""
                myOrder.Freifeld16 = ""
                myOrder.Freifeld17 = ""
                myOrder.Freifeld18 = ""
                myOrder.Freifeld19 = ""
                Return myOrder
            Catch ex As Exception
                myOrder.IsSuccessful = False
                myOrder.Message = ex.Message
                myOrder.MessageID = -1
                myOrder.Kennzeichen = ""
                myOrder.Hersteller = ""
                myOrder.Modell = ""
                myOrder.FahrgestellNr = ""
                myOrder.Fahrzeugart = ""
                myOrder.WANr = ""
                myOrder.WABez = ""
                myOrder.LauflFormat = ""
                myOrder.Auftragsart = ""
                myOrder.PersonalName = ""
                myOrder.freiesKennzeichen = ""
                myOrder.freieZulassung = ""
                myOrder.freieFahrgestellNr = ""
                myOrder.DebitorNr = ""
                myOrder.Firma = ""
                myOrder.TerminGUID = ""
                myOrder.Standort = ""
                myOrder.Freifeld0 = ""
                myOrder.Freifeld1 = ""
                myOrder.Freifeld2 = ""
                myOrder.Freifeld3 = ""
                myOrder.Freifeld4 = ""
                myOrder.Freifeld5 = ""
                myOrder.Freifeld6 = ""
                myOrder.Freifeld7 = ""
                myOrder.Freifeld8 = ""
                myOrder.Freifeld9 = ""
                myOrder.Freifeld10 = ""
                myOrder.Freifeld11 = ""
                myOrder.Freifeld12 = ""
                myOrder.Freifeld13 = ""
                myOrder.Freifeld14 = ""
                myOrder.Freifeld15 = ""
                myOrder.Freifeld16 = ""
                myOrder.Freifeld17 = ""
                myOrder.Freifeld18 = ""
                myOrder.Freifeld19 = ""
                Return myOrder
            End Try

        End Function

        ''' <summary>
        ''' Single-order counterpart of the Shared GetList. It checks web-service permission for
        ''' "frmWerkstattauftrag" and then calls the instance GetDetails, which runs its own
        ''' ValidateRight on the same user.
        ''' </summary>
        Public Shared Function GetDetails(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As Order_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim myOrder As New WorkshopERP.Orders(mydb)
            Try
                Dim Response As General.General_Response = myRegistration.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                If Response.IsSuccessful = True Then
                    Return myOrder.GetDetails(ID, User)
                Else
                    ' A refused web-service check returns that status with blank string fields, so
                    ' the response has the same shape as a found order.
                    Dim myOrderResponse As Order_Response
                    myOrderResponse.IsSuccessful = Response.IsSuccessful
                    myOrderResponse.Message = Response.Message
                    myOrderResponse.MessageID = Response.MessageID
                    myOrderResponse.Kennzeichen = ""
                    myOrderResponse.Hersteller = ""
                    myOrderResponse.Modell = ""
                    myOrderResponse.FahrgestellNr = ""
                    myOrderResponse.Fahrzeugart = ""
                    myOrderResponse.WANr = ""
                    myOrderResponse.WABez = ""
                    myOrderResponse.LauflFormat = ""
                    myOrderResponse.Auftragsart = ""
                    myOrderResponse.PersonalName = ""
                    myOrderResponse.freiesKennzeichen = ""
                    myOrderResponse.freieZulassung = ""
                    myOrderResponse.freieFahrgestellNr = ""
                    myOrderResponse.DebitorNr = ""
                    myOrderResponse.Firma = ""
                    myOrderResponse.TerminGUID = ""
                    myOrderResponse.Standort = ""
                    myOrderResponse.Freifeld0 = ""
                    myOrderResponse.Freifeld1 = ""
                    myOrderResponse.Freifeld2 = ""
                    myOrderResponse.Freifeld3 = ""
                    myOrderResponse.Freifeld4 = ""
                    myOrderResponse.Freifeld5 = ""
                    myOrderResponse.Freifeld6 = ""
                    myOrderResponse.Freifeld7 = ""
                    myOrderResponse.Freifeld8 = ""
                    myOrderResponse.Freifeld9 = ""
                    myOrderResponse.Freifeld10 = ""
                    myOrderResponse.Freifeld11 = ""
                    myOrderResponse.Freifeld12 = ""
                    myOrderResponse.Freifeld13 = ""
                    myOrderResponse.Freifeld14 = ""
                    myOrderResponse.Freifeld15 = ""
                    myOrderResponse.Freifeld16 = ""
                    myOrderResponse.Freifeld17 = ""
                    myOrderResponse.Freifeld18 = ""
                    myOrderResponse.Freifeld19 = ""

                    Return myOrderResponse
                End If
            Catch ex As Exception
                ' An exception raised here or escaping the instance call becomes MessageID -1. The
                ' instance method already turns its own errors into responses.
                Dim myOrderResponse As Order_Response
                myOrderResponse.IsSuccessful = False
                myOrderResponse.Message = ex.Message
                myOrderResponse.MessageID = -1
                myOrderResponse.Kennzeichen = ""
                myOrderResponse.Hersteller = ""
                myOrderResponse.Modell = ""
                myOrderResponse.FahrgestellNr = ""
                myOrderResponse.Fahrzeugart = ""
                myOrderResponse.WANr = ""
                myOrderResponse.WABez = ""
                myOrderResponse.LauflFormat = ""
                myOrderResponse.Auftragsart = ""
                myOrderResponse.PersonalName = ""
                myOrderResponse.freiesKennzeichen = ""
                myOrderResponse.freieZulassung = ""
                myOrderResponse.freieFahrgestellNr = ""
                myOrderResponse.DebitorNr = ""
                myOrderResponse.Firma = ""
                myOrderResponse.TerminGUID = ""
                myOrderResponse.Standort = ""
                myOrderResponse.Freifeld0 = ""
                myOrderResponse.Freifeld1 = ""
                myOrderResponse.Freifeld2 = ""
                myOrderResponse.Freifeld3 = ""
                myOrderResponse.Freifeld4 = ""
                myOrderResponse.Freifeld5 = ""
                myOrderResponse.Freifeld6 = ""
                myOrderResponse.Freifeld7 = ""
                myOrderResponse.Freifeld8 = ""
                myOrderResponse.Freifeld9 = ""
                myOrderResponse.Freifeld10 = ""
                myOrderResponse.Freifeld11 = ""
                myOrderResponse.Freifeld12 = ""
                myOrderResponse.Freifeld13 = ""
                myOrderResponse.Freifeld14 = ""
                myOrderResponse.Freifeld15 = ""
                myOrderResponse.Freifeld16 = ""
                myOrderResponse.Freifeld17 = ""
                myOrderResponse.Freifeld18 = ""
                myOrderResponse.Freifeld19 = ""
                Return myOrderResponse
            Finally
                ' The database is disposed only after the instance GetDetails has produced the
                ' returned value.
                mydb.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Stores a Base64-encoded document for order WAID in the directory named by parameter 8004
        ''' and records it in WerkstattauftragDokumente. The steps run in a fixed order (right check
        ''' for "frmWAErfassen", parameter lookup, file-name check, file write, INSERT, identity
        ''' read). The first failing step's status becomes the response, and exceptions give
        ''' MessageID -1.
        ''' </summary>
        Public Function CreateOrderDocument(WAID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As DateTime, Base64Stream As String, User As String) As General.Database.Insert_Response
            Dim myResponse As General.Database.Insert_Response
            Dim myRegistration As New General.Registration(mydb)
            Dim myParameter As New General.Parameter(mydb)
            Dim Response As General.General_Response
            Dim ParameterResponse As General.Parameter.Parameter_Response
            Dim myFiles As New General.Files
            Try
                Response = myRegistration.ValidateRight(User, "frmWAErfassen")
                If Response.IsSuccessful = True Then
                    ' Parameter 8004's Text is used as the storage directory. If the lookup fails,
                    ' its status is returned and nothing is written.
                    ParameterResponse = myParameter.GetParameter(8004)
                    If ParameterResponse.IsSuccessful = True Then
                        Dim SQL As String
                        Dim DatumSQL As String
                        Dim Pfad As String = ParameterResponse.Text
                        ' The trailing backslash lets Pfad & Dateiname name a file inside the
                        ' directory, so "D:\Docs" with "a.pdf" becomes "D:\Docs\a.pdf" rather than
                        ' "D:\Docsa.pdf".
                        If Not Pfad.EndsWith("\") Then
                            Pfad &= "\"
                        End If
                        ' GetFullPath makes the base absolute, so it can be compared directly with
                        ' the resolved target below.
                        Dim BasisPfad As String = System.IO.Path.GetFullPath(Pfad)
                        ' The trailing separator (a backslash on Windows) makes the prefix test stop
                        ' at a directory boundary. Without it, base "C:\Docs" would also accept "C:\Docs2\a.pdf".
                        If Not BasisPfad.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            BasisPfad &= System.IO.Path.DirectorySeparatorChar
                        End If
                        ' Resolving the combined path collapses "..\" segments. With base
                        ' "D:\Docs\", a Dateiname of "..\x.pdf" resolves to "D:\x.pdf", which then
                        ' fails the prefix test.
                        Dim ZielPfad As String = System.IO.Path.GetFullPath(Pfad & Dateiname)
                        ' The length test rejects a name that resolves to the directory itself; an
                        ' empty Dateiname gives "D:\Docs\", the same length as the base. The
                        ' thrown ArgumentException lands in the catch below as MessageID -1 before
                        ' any file is written.
                        If ZielPfad.Length <= BasisPfad.Length OrElse Not ZielPfad.StartsWith(BasisPfad, StringComparison.OrdinalIgnoreCase) Then
                            Throw New ArgumentException("Invalid file name: " & Dateiname)
                        End If
                        ' The file is written before the row is inserted, so a failed write
                        ' returns the Files status and adds no row. The path written is Pfad &
                        ' Dateiname, the unresolved form of the target that was just checked.
                        Response = myFiles.WriteBase64StreamToFile(Base64Stream, Pfad & Dateiname)
                        If Response.IsSuccessful = True Then
                            ' DateTime.MinValue is treated as "no date" and stored as NULL. Both
                            ' branches end with ", '", which opens the quoted User value that
                            ' follows in the statement.
                            If Datum = DateTime.MinValue Then
                                DatumSQL = "NULL, '"
                            Else
                                ' The ISO 8601 form ("s") does not depend on the culture the
                                ' process runs under.
                                DatumSQL = "'" & Datum.ToString("s") & "', '"
                            End If
                            ' Single quotes in text values are doubled so they stay inside their
                            ' SQL literals, so a Bezeichnung of it's becomes 'it''s'. WAID and
                            ' PersonalID are integers written inside quotes. Pfad stores the same
                            ' path the file was written to, and LetzterZugriff_Datum is the
                            ' current local time.
                            SQL = "INSERT INTO WerkstattauftragDokumente (WAID, Bezeichnung, Pfad, PersonalID, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & WAID & "', '" & Replace(Bezeichnung, "'", "''") & "', '" & Replace(Pfad & Dateiname, "'", "''") & "', '" & PersonalID & "', " & DatumSQL & Replace(User, "'", "''") & "', '" & Now.ToString("s") & "')"
                            Response = mydb.ExecuteSQL(SQL)
                            ' @@IDENTITY gives the last identity value generated in the session,
                            ' so it is the new row's ID only if mydb runs this query in the same
                            ' session as the INSERT. The query runs even when the INSERT failed.
                            Dim RS As System.Data.OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                            RS.Read()
                            ' Identity is copied only after a successful INSERT; otherwise it
                            ' keeps its default.
                            If Response.IsSuccessful = True Then myResponse.Identity = RS("ID")
                            ' The reader is closed here so that it does not stay open on mydb
                            ' after the method returns.
                            RS.Close()
                            If Response.IsSuccessful = True Then
                                myResponse.IsSuccessful = True
                                myResponse.Message = "Order successfully created"
                                ' MessageID 610 signals that both the file write and the INSERT
                                ' succeeded.
                                myResponse.MessageID = 610
                            Else
                                myResponse.IsSuccessful = Response.IsSuccessful
                                myResponse.Message = Response.Message
                                myResponse.MessageID = Response.MessageID
                            End If
                        Else
                            ' A failed file write passes the Files status through, and no INSERT
                            ' is attempted.
                            myResponse.IsSuccessful = Response.IsSuccessful
                            myResponse.Message = Response.Message
                            myResponse.MessageID = Response.MessageID
                        End If
                    Else
                        ' A failed parameter lookup passes its status through, and neither a file
                        ' nor a row is created.
                        myResponse.IsSuccessful = ParameterResponse.IsSuccessful
                        myResponse.Message = ParameterResponse.Message
                        myResponse.MessageID = ParameterResponse.MessageID
                    End If
                Else
                    ' A refused right passes ValidateRight's status through before anything is
                    ' read or written.
                    myResponse.IsSuccessful = Response.IsSuccessful
                    myResponse.Message = Response.Message
                    myResponse.MessageID = Response.MessageID
                End If
            Catch ex As Exception
                ' This catch also receives the ArgumentException from the file-name check and any
                ' failure of the identity read.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try
            Return myResponse
        End Function

        ''' <summary>
        ''' Web-service entry for storing an order document. It checks User, Password and DeviceID
        ''' for "frmWAErfassen", then lets the instance method repeat the right check and do the
        ''' write and insert on the same database.
        ''' </summary>
        Public Shared Function CreateOrderDocument(ConnectionString As String, WAID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As DateTime, Base64Stream As String, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response
            Dim myResponse As General.Database.Insert_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(mydb)
            Dim Response As General.General_Response
            Dim myOrder As New WorkshopERP.Orders(mydb)
            Try
                Response = myRegistration.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If Response.IsSuccessful = True Then
                    ' The instance result, including Identity, is returned unchanged.
                    myResponse = myOrder.CreateOrderDocument(WAID, Bezeichnung, Dateiname, PersonalID, Datum, Base64Stream, User)
                Else
                    ' On a refused web-service check only the status fields are set; Identity
                    ' keeps its default.
                    myResponse.IsSuccessful = Response.IsSuccessful
                    myResponse.Message = Response.Message
                    myResponse.MessageID = Response.MessageID
                End If
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                ' Disposal comes after the instance method has returned, so its INSERT and
                ' identity read have already completed.
                mydb.Dispose()
            End Try
            Return myResponse
        End Function

    End Class

End Class
