Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState

<System.Web.Services.WebService(namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class GeneralRegistration
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Every web method here fetches the connection string from GetSellaDorConnectionString on each
    ''' call rather than keeping it, then passes it as the first argument to the quadelio library,
    ''' ahead of the caller's own values.
    ''' </summary>
    <WebMethod()> _
    Public Function ListUserLogins() As quadelio.General.Registration.UserLogins_Response()
        Return quadelio.General.Registration.ListUserLogins(WebserviceConfiguration.GetSellaDorConnectionString)
    End Function

    ''' <summary>
    ''' User, Password and DeviceID are forwarded unchanged; this method does no checking of its own
    ''' and returns whatever ValidateLogin produces.
    ''' </summary>
    <WebMethod()> _
    Public Function ValidateMobileDeviceLogin(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response
        Return quadelio.General.Registration.ValidateLogin(WebserviceConfiguration.GetSellaDorConnectionString, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' The five caller arguments are forwarded in the order they arrive, after the connection
    ''' string.
    ''' </summary>
    <WebMethod()> _
    Public Function ActivateMobileDevice(ByVal Aktivierungscode As String, ByVal GeräteID As String, ByVal Kurzbezeichnung As String, ByVal User As String, ByVal Password As String) As quadelio.General.General_Response
        Return quadelio.General.Registration.ActivateMobileDevice(WebserviceConfiguration.GetSellaDorConnectionString, Aktivierungscode, GeräteID, Kurzbezeichnung, User, Password)
    End Function

    ''' <summary>
    ''' Nummer is passed through as given, along with the same User, Password and DeviceID triple
    ''' the other methods use.
    ''' </summary>
    <WebMethod()> _
    Public Function GetParameter(ByVal Nummer As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Parameter.Parameter_Response
        Return quadelio.General.Parameter.GetParameter(WebserviceConfiguration.GetSellaDorConnectionString, Nummer, User, Password, DeviceID)
    End Function

End Class
