' Publishes workshop order operations as SOAP web methods over quadelio.WorkshopERP.Orders and
' quadelio.General.Parameter, covering orders, their user-defined fields, attached documents, item
' positions and work positions. Each method is a pass-through with no state: it reads the
' connection string from WebserviceConfiguration on every call and forwards its arguments by
' position, with User, Password and DeviceID last. Child records are created against an order's
' WAID and afterwards updated or deleted by their own ID. Creating one therefore needs the order's
' WAID, while changing or removing one needs the child's ID.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports quadelio

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class WorkshopOrders
    Inherits System.Web.Services.WebService

#Region "Orders"

    ''' <summary>
    ''' All arguments are forwarded by position into a long list. Reordering or inserting a
    ''' parameter without matching CreateOrder's signature would silently shift values of the same
    ''' type, for example TerminVon into TerminBis.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateOrder(ByVal KFZNr As Integer, ByVal KundenNr As Integer, ByVal WANr As String, ByVal WABez As String, ByVal Kilometerstand As Integer, ByVal LauflEinheit As Integer, ByVal freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String, ByVal Datum As System.DateTime, ByVal Zeitvorgabe As Integer, ByVal Erledigt As Boolean, ByVal Fremdauftrag As Boolean, ByVal PersonalID As Integer, ByVal TerminVon As DateTime, ByVal TerminBis As DateTime, ByVal Gebucht As Boolean, ByVal Standort As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        CreateOrder = quadelio.WorkshopERP.Orders.CreateOrder(WebserviceConfiguration.GetSellaDorConnectionString(), KFZNr, KundenNr, WANr, WABez, Kilometerstand, LauflEinheit, freiesKennzeichen, freieZulassung, freieFahrgestellNr, Datum, Zeitvorgabe, Erledigt, Fremdauftrag, PersonalID, TerminVon, TerminBis, Gebucht, Standort, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Takes the same argument list as CreateOrder with the order ID in front, and returns a
    ''' General_Response rather than an Insert_Response.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateOrder(ByVal ID As Integer, ByVal KFZNr As Integer, ByVal KundenNr As Integer, ByVal WANr As String, ByVal WABez As String, ByVal Kilometerstand As Integer, ByVal LauflEinheit As Integer, ByVal freiesKennzeichen As String, freieZulassung As String, freieFahrgestellNr As String, ByVal Datum As System.DateTime, ByVal Zeitvorgabe As Integer, ByVal Erledigt As Boolean, ByVal Fremdauftrag As Boolean, ByVal PersonalID As Integer, ByVal TerminVon As DateTime, ByVal TerminBis As DateTime, ByVal Gebucht As Boolean, ByVal Standort As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        UpdateOrder = quadelio.WorkshopERP.Orders.UpdateOrder(WebserviceConfiguration.GetSellaDorConnectionString(), ID, KFZNr, KundenNr, WANr, WABez, Kilometerstand, LauflEinheit, freiesKennzeichen, freieZulassung, freieFahrgestellNr, Datum, Zeitvorgabe, Erledigt, Fremdauftrag, PersonalID, TerminVon, TerminBis, Gebucht, Standort, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteOrder(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        ' Deletion is by ID alone; whether dependent documents and positions are removed with the
        ' order is decided by DeleteOrder.
        DeleteOrder = quadelio.WorkshopERP.Orders.DeleteOrder(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' KFZNr and KundenNr stay strings and are passed without parsing, unlike
    ''' WorkshopItems.GetStockInventoryList, so handling empty or non-numeric text is left to
    ''' GetList.
    ''' </summary>
    <WebMethod()> _
    Public Function GetOrdersList(ByVal KFZNr As String, ByVal KundenNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.Order_Response()
        ' GetOrdersList, GetOrdersListOpen and GetOrdersListClosed differ only in the two Booleans
        ' after DeviceID: False/False here, True/False for open and False/True for closed.
        ' SortByField is passed first and is not checked.
        GetOrdersList = quadelio.WorkshopERP.Orders.GetList(WebserviceConfiguration.GetSellaDorConnectionString(), SortByField, User, Password, DeviceID, False, False, KFZNr, KundenNr)
    End Function

    <WebMethod()> _
    Public Function GetOrdersListOpen(ByVal KFZNr As String, ByVal KundenNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.Order_Response()
        GetOrdersListOpen = quadelio.WorkshopERP.Orders.GetList(WebserviceConfiguration.GetSellaDorConnectionString(), SortByField, User, Password, DeviceID, True, False, KFZNr, KundenNr)
    End Function

    <WebMethod()> _
    Public Function GetOrdersListClosed(ByVal KFZNr As String, ByVal KundenNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.Order_Response()
        GetOrdersListClosed = quadelio.WorkshopERP.Orders.GetList(WebserviceConfiguration.GetSellaDorConnectionString(), SortByField, User, Password, DeviceID, False, True, KFZNr, KundenNr)
    End Function

    <WebMethod()> _
    Public Function GetOrderDetails(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.Order_Response
        ' Returns a single Order_Response, the same type the list methods return in arrays.
        GetOrderDetails = quadelio.WorkshopERP.Orders.GetDetails(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function ListUserFields(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Parameter.UserFields_Response()
        ' The form key and the three numbers are fixed literals, so callers cannot choose which
        ' field definitions are listed.
        ListUserFields = quadelio.General.Parameter.ListUserFields(WebserviceConfiguration.GetSellaDorConnectionString(), "frmWAErfassen", 168, 169, 170, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Freifeld0 to 19 are strings, 20 to 24 are dates and 25 to 29 are Booleans. They go to
    ''' UpdateUserFields by position, so the parameter order here must match the library's.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateUserFields(ByVal WAID As Integer, ByVal Freifeld0 As String, ByVal Freifeld1 As String, ByVal Freifeld2 As String, ByVal Freifeld3 As String, ByVal Freifeld4 As String, ByVal Freifeld5 As String, ByVal Freifeld6 As String, ByVal Freifeld7 As String, ByVal Freifeld8 As String, ByVal Freifeld9 As String, ByVal Freifeld10 As String, ByVal Freifeld11 As String, ByVal Freifeld12 As String, ByVal Freifeld13 As String, ByVal Freifeld14 As String, ByVal Freifeld15 As String, ByVal Freifeld16 As String, ByVal Freifeld17 As String, ByVal Freifeld18 As String, ByVal Freifeld19 As String, ByVal Freifeld20 As Date, ByVal Freifeld21 As Date, ByVal Freifeld22 As Date, ByVal Freifeld23 As Date, ByVal Freifeld24 As Date, ByVal Freifeld25 As Boolean, ByVal Freifeld26 As Boolean, ByVal Freifeld27 As Boolean, ByVal Freifeld28 As Boolean, ByVal Freifeld29 As Boolean, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        ' Passes the same "frmWAErfassen" literal as ListUserFields, then two further fixed string
        ' literals and WAID. Keep the literals in step with ListUserFields when changing either.
        UpdateUserFields = quadelio.General.Parameter.UpdateUserFields(WebserviceConfiguration.GetSellaDorConnectionString(), "frmWAErfassen", "WerkstattauftragFreifelder", "WAID", WAID, Freifeld0, Freifeld1, Freifeld2, Freifeld3, Freifeld4, Freifeld5, Freifeld6, Freifeld7, Freifeld8, Freifeld9, Freifeld10, Freifeld11, Freifeld12, Freifeld13, Freifeld14, Freifeld15, Freifeld16, Freifeld17, Freifeld18, Freifeld19, Freifeld20, Freifeld21, Freifeld22, Freifeld23, Freifeld24, Freifeld25, Freifeld26, Freifeld27, Freifeld28, Freifeld29, User, Password, DeviceID)
    End Function

#End Region

#Region "Orders - Documents"

    ''' <summary>
    ''' The file content arrives as Base64 text in Base64Stream and is forwarded as a string;
    ''' decoding, storage and any check on Dateiname are left to CreateOrderDocument.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateOrderDocument(ByVal WAID As Integer, ByVal Bezeichnung As String, ByVal Dateiname As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal Base64Stream As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        CreateOrderDocument = quadelio.WorkshopERP.Orders.CreateOrderDocument(WebserviceConfiguration.GetSellaDorConnectionString(), WAID, Bezeichnung, Dateiname, PersonalID, Datum, Base64Stream, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Takes no Dateiname or Base64Stream, so this service can change only Bezeichnung, PersonalID
    ''' and Datum of an existing document. Replacing the content here needs a delete and a create.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateOrderDocument(ByVal ID As Integer, ByVal Bezeichnung As String, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        UpdateOrderDocument = quadelio.WorkshopERP.Orders.UpdateOrderDocument(WebserviceConfiguration.GetSellaDorConnectionString(), ID, Bezeichnung, PersonalID, Datum, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteOrderDocument(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        DeleteOrderDocument = quadelio.WorkshopERP.Orders.DeleteOrderDocument(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' ID, WAID and NoBase64Stream are forwarded unchanged; which combination selects which
    ''' documents, and whether the content is left out, is decided by GetOrderDocuments.
    ''' </summary>
    <WebMethod()> _
    Public Function GetOrderDocuments(ByVal ID As Integer, ByVal WAID As Integer, ByVal NoBase64Stream As Boolean, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Files.Base64File_Response()
        GetOrderDocuments = quadelio.WorkshopERP.Orders.GetOrderDocuments(WebserviceConfiguration.GetSellaDorConnectionString(), ID, WAID, NoBase64Stream, User, Password, DeviceID)
    End Function

#End Region

#Region "Orders - Item positions"

    ''' <summary>
    ''' Creates the position under WAID. UpdateOrderItemPosition can change ArtikelID, Menge, EPreis
    ''' and Lagerstelle but not WAID, so a position cannot be moved to another order through this
    ''' service.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateOrderItemPosition(ByVal WAID As Integer, ByVal ArtikelID As Integer, ByVal Menge As Double, ByVal EPreis As Double, ByVal Lagerstelle As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        CreateOrderItemPosition = quadelio.WorkshopERP.Orders.CreateOrderItemPosition(WebserviceConfiguration.GetSellaDorConnectionString(), WAID, ArtikelID, Menge, EPreis, Lagerstelle, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function UpdateOrderItemPosition(ByVal ID As Integer, ByVal ArtikelID As Integer, ByVal Menge As Double, ByVal EPreis As Double, ByVal Lagerstelle As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        UpdateOrderItemPosition = quadelio.WorkshopERP.Orders.UpdateOrderItemPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ID, ArtikelID, Menge, EPreis, Lagerstelle, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteOrderItemPosition(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        DeleteOrderItemPosition = quadelio.WorkshopERP.Orders.DeleteOrderItemPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Like GetOrderWorkPositions and GetOrderDocuments, this method takes both ID and WAID and
    ''' forwards them in that order.
    ''' </summary>
    <WebMethod()> _
    Public Function GetOrderItemPositions(ByVal ID As Integer, ByVal WAID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.OrderItemPosition_Response()
        GetOrderItemPositions = quadelio.WorkshopERP.Orders.GetOrderItemPositions(WebserviceConfiguration.GetSellaDorConnectionString(), ID, WAID, User, Password, DeviceID)
    End Function

#End Region

#Region "Orders - Work positions"

    ''' <summary>
    ''' Work positions follow the same pattern as item positions but carry PersonalID and Datum
    ''' instead of ArtikelID and Lagerstelle. As there, WAID is set at creation and later calls use
    ''' the position ID.
    ''' </summary>
    <WebMethod()> _
    Public Function CreateOrderWorkPosition(ByVal WAID As Integer, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal Menge As Double, ByVal EPreis As Double, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
        CreateOrderWorkPosition = quadelio.WorkshopERP.Orders.CreateOrderWorkPosition(WebserviceConfiguration.GetSellaDorConnectionString(), WAID, PersonalID, Datum, Menge, EPreis, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Update changes PersonalID, Datum, Menge and EPreis, and the order link set through WAID is
    ''' not among its arguments.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateOrderWorkPosition(ByVal ID As Integer, ByVal PersonalID As Integer, ByVal Datum As Date, ByVal Menge As Double, ByVal EPreis As Double, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        UpdateOrderWorkPosition = quadelio.WorkshopERP.Orders.UpdateOrderWorkPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ID, PersonalID, Datum, Menge, EPreis, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function DeleteOrderWorkPosition(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
        DeleteOrderWorkPosition = quadelio.WorkshopERP.Orders.DeleteOrderWorkPosition(WebserviceConfiguration.GetSellaDorConnectionString(), ID, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetOrderWorkPositions(ByVal ID As Integer, ByVal WAID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As WorkshopERP.Orders.OrderWorkPosition_Response()
        GetOrderWorkPositions = quadelio.WorkshopERP.Orders.GetOrderWorkPositions(WebserviceConfiguration.GetSellaDorConnectionString(), ID, WAID, User, Password, DeviceID)
    End Function

#End Region

End Class
