' Exposes supplier lookups as SOAP web methods that keep no state. Each call reads the connection
' string from WebserviceConfiguration and passes it, with the caller's User, Password and
' DeviceID, unchanged to quadelio.Supplier.MasterData. The library's response objects are returned
' as the serialized result.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports quadelio

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class SupplierMasterData
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetSupplierMasterData(ByVal LieferantenNr As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.Supplier.MasterData.MasterData_Response
        GetSupplierMasterData = quadelio.Supplier.MasterData.GetMasterData(WebserviceConfiguration.GetSellaDorConnectionString(), LieferantenNr, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetSupplierList(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Supplier.MasterData.MasterData_Response()
        ' Unlike GetSupplierMasterData, no LieferantenNr is taken here, and the array from GetList
        ' is returned as it comes.
        GetSupplierList = quadelio.Supplier.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID)
    End Function

End Class
