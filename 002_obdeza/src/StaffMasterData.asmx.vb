Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState

<System.Web.Services.WebService(namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class StaffMasterData
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Like every method in this service, it resolves the connection string on each call and
    ''' forwards the caller's User, Password and DeviceID unchanged to the quadelio library,
    ''' returning its response as is.
    ''' </summary>
    <WebMethod()> _
    Public Function GetStaffMasterData(ByVal PersonalID As Integer, ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response
  Return quadelio.Staff.MasterData.GetMasterData(WebserviceConfiguration.GetSellaDorConnectionString, PersonalID, User, Password, DeviceID)
End Function

''' <summary>
''' The six list methods all call GetList and differ only in the three trailing Booleans. The
''' Drivers variants set the first, the Users variants the second and the Active variants the third;
''' this one passes all three as False.
''' </summary>
<WebMethod()>
    Public Function GetStaffList(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, False, False, False)
End Function

''' <summary>
''' Same call as GetStaffList with only the third flag set.
''' </summary>
<WebMethod()>
    Public Function GetStaffListActive(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, False, False, True)
End Function

''' <summary>
''' Same call as GetStaffList with only the first flag set.
''' </summary>
<WebMethod()>
    Public Function GetStaffListDrivers(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, True, False, False)
End Function

''' <summary>
''' Sets the first and third flags, combining the Drivers and Active variants.
''' </summary>
<WebMethod()>
    Public Function GetStaffListDriversActive(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, True, False, True)
End Function

''' <summary>
''' Same call as GetStaffList with only the second flag set.
''' </summary>
<WebMethod()>
    Public Function GetStaffListUsers(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, False, True, False)
End Function

''' <summary>
''' Sets the second and third flags, combining the Users and Active variants.
''' </summary>
<WebMethod()>
    Public Function GetStaffListUsersActive(ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.MasterData_Response()
  Return quadelio.Staff.MasterData.GetList(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID, False, True, True)
End Function

''' <summary>
''' Forwards PersonalID together with the caller's credentials and returns an array of
''' AssignedVehicles_Response.
''' </summary>
<WebMethod()>
    Public Function CurrentAssignedVehicles(ByVal PersonalID As Integer, ByVal User As String, Password As String, DeviceID As String) As  quadelio.Staff.MasterData.AssignedVehicles_Response()
  Return quadelio.Staff.MasterData.CurrentAssignedVehicles(WebserviceConfiguration.GetSellaDorConnectionString, PersonalID, User, Password, DeviceID)
End Function
End Class
