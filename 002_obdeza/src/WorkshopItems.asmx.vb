' Publishes item, stock, inventory, goods-receipt and label-printing operations as SOAP web
' methods over quadelio.WorkshopERP.Items and Warehouse. Every web method reads the connection
' string from WebserviceConfiguration on each call and forwards it first, followed by the request
' values and the User, Password and DeviceID credentials, so the class keeps no state between
' requests. Only GetStockInventoryList does work of its own: it runs its string ArtikelID through
' ParseOptionalInteger and answers a conversion failure itself instead of calling the library.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports quadelio

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class WorkshopItems
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Turns an optional numeric string into an Integer through the ByRef outputs, and returns
    ''' False only when text is present but is not a valid Int32. For example, Nothing or "  " give
    ''' True and 0, "42" gives True and 42, and "4x" gives False with Message "'4x' cannot be
    ''' converted to System.Int32.".
    ''' </summary>
    Private Function ParseOptionalInteger(ByVal Value As String, ByRef ParsedValue As Integer, ByRef Message As String) As Boolean
        ' Both outputs are reset first, so a blank input leaves 0 and an empty message rather than
        ' whatever values the caller passed in.
        ParsedValue = 0
        Message = ""

        If Value Is Nothing OrElse Trim(Value) = "" Then
            Return True
        End If

        ' TryParse accepts surrounding whitespace and a leading sign, and it sets ParsedValue to 0
        ' when it fails. Out-of-range text such as "3000000000" therefore also ends up here.
        If Integer.TryParse(Value, ParsedValue) = False Then
            Message = "'" & Value & "' cannot be converted to System.Int32."
            Return False
        End If

        Return True
    End Function

    <WebMethod()> _
    Public Function GetItemMasterData(ByVal ArtikelID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Items.MasterData_Response
        ' Shares GetMasterDataID with GetItemMasterDataID, but this method passes ArtikelID as an
        ' Integer while that one passes a String. The library's signatures decide how each call is
        ' bound.
        GetItemMasterData = quadelio.WorkshopERP.Items.GetMasterDataID(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetItemMasterDataID(ByVal ArtikelID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Items.MasterData_Response
        GetItemMasterDataID = quadelio.WorkshopERP.Items.GetMasterDataID(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetItemMasterDataMatchcode(ByVal Matchcode As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Items.MasterData_Response()
        GetItemMasterDataMatchcode = quadelio.WorkshopERP.Items.GetMasterDataMatchcode(WebserviceConfiguration.GetSellaDorConnectionString(), Matchcode, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetStockData(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Items.StockData_Response()
        GetStockData = quadelio.WorkshopERP.Items.GetStockData(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetItemStockPositions(ByVal ArtikelID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Warehouse.ItemPosition_Response()
        GetItemStockPositions = quadelio.WorkshopERP.Warehouse.GetItemStockPositions(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetItemInventoryList(ByVal ArtikelID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Warehouse.ItemInventory_Response()
        ' The argument order differs from the neighbouring calls: the credentials come before
        ' ArtikelID in this library call, so keep that order when editing.
        GetItemInventoryList = quadelio.WorkshopERP.Warehouse.GetItemInventoryList(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID, ArtikelID)
    End Function

    ''' <summary>
    ''' ArtikelID is a String here so a caller can leave it empty. Empty or missing text becomes 0
    ''' before it is forwarded, and Lagerstelle is passed through unchecked.
    ''' </summary>
    <WebMethod()> _
    Public Function GetStockInventoryList(ByVal ArtikelID As String, ByVal Lagerstelle As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Warehouse.StockInventory_Response()
        Dim ParsedArtikelID As Integer
        Dim conversionMessage As String = ""

        ' On a parse failure the library is never called, and no connection string is read.
        If ParseOptionalInteger(ArtikelID, ParsedArtikelID, conversionMessage) = False Then
            ' Dim response(0) creates a one-element array, so callers get the same array shape as
            ' a real result, marked with IsSuccessful False, the conversion text and MessageID -1.
            Dim response(0) As WorkshopERP.Warehouse.StockInventory_Response
            response(0).IsSuccessful = False
            response(0).Message = conversionMessage
            response(0).MessageID = -1
            Return response
        Else
            ' ParsedArtikelID is 0 when ArtikelID was blank, and it is passed after the
            ' credentials, following the same order as GetItemInventoryList.
            Return quadelio.WorkshopERP.Warehouse.GetStockInventoryList(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID, ParsedArtikelID, Lagerstelle)
        End If
    End Function

    <WebMethod()> _
    Public Function CreateInventoryPosition(ByVal ArtikelID As Integer, ByVal Lagerstelle As String, ByVal IstBestand As Double, ByVal Datum As System.DateTime, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        ' Create, update and delete all identify an inventory position by ArtikelID plus
        ' Lagerstelle, and delete needs neither IstBestand nor Datum.
        CreateInventoryPosition = quadelio.WorkshopERP.Warehouse.CreateInventoryPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, Lagerstelle, IstBestand, Datum, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function UpdateInventoryPosition(ByVal ArtikelID As Integer, ByVal Lagerstelle As String, ByVal IstBestand As Double, ByVal Datum As System.DateTime, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        UpdateInventoryPosition = quadelio.WorkshopERP.Warehouse.UpdateInventoryPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, Lagerstelle, IstBestand, Datum, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteInventoryPosition(ByVal ArtikelID As Integer, ByVal Lagerstelle As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        DeleteInventoryPosition = quadelio.WorkshopERP.Warehouse.DeleteInventoryPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, Lagerstelle, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function CreateReceiptPosition(ByVal ArtikelID As Integer, LieferantenNr As Integer, ByVal Menge As Double, ByVal EPreis As Double, ByVal Lagerstelle As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        ' Creation takes ArtikelID, LieferantenNr and Lagerstelle, but DeleteReceiptPosition and
        ' PrintReceiptLabel identify the position only by its numeric ID.
        CreateReceiptPosition = quadelio.WorkshopERP.Warehouse.CreateReceiptPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ArtikelID, LieferantenNr, Menge, EPreis, Lagerstelle, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteReceiptPosition(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        DeleteReceiptPosition = quadelio.WorkshopERP.Warehouse.DeleteReceiptPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetLabelPrinters(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Warehouse.LabelPrinter_Response()
        GetLabelPrinters = quadelio.WorkshopERP.Warehouse.GetLabelPrinters(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function PrintReceiptLabel(ByVal User As String, ByVal Password As String, ByVal DeviceID As String, ByVal ReceiptPositionID As Integer, ByVal PrinterID As Integer, ByVal Copies As Integer) As General.General_Response
        ' Here the credentials come before ReceiptPositionID, PrinterID and Copies, both in this
        ' signature and in the library call, unlike most methods in this class.
        PrintReceiptLabel = quadelio.WorkshopERP.Warehouse.PrintReceiptLabel(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID, ReceiptPositionID, PrinterID, Copies)
    End Function

End Class
