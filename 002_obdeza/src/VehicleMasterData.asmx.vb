' Exposes vehicle lookups as SOAP web methods that keep no state. Every call reads the connection
' string from WebserviceConfiguration and forwards it, with the credentials and DeviceID, to
' quadelio.Vehicle.MasterData. The result is returned unchanged.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports quadelio

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class VehicleMasterData
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetVehicleMasterData(ByVal KFZNr As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.Vehicle.MasterData.MasterData_Response
        GetVehicleMasterData = quadelio.Vehicle.MasterData.GetMasterData(WebserviceConfiguration.GetSellaDorConnectionString(), KFZNr, User, Password, DeviceID)
    End Function

    <WebMethod()> _
    Public Function GetVehicleList(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As Vehicle.MasterData.MasterData_Response()
        ' Returns an array rather than a single response, and no KFZNr is passed, so the set
        ' returned is decided by GetList alone.
        GetVehicleList = quadelio.Vehicle.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString(), User, Password, DeviceID)
    End Function

End Class
