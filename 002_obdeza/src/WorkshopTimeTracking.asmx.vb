' Exposes booking positions, records carrying Beginn and Ende dates for a WAID, as SOAP web
' methods that forward to WorkshopERP.TimeTracking. Each call puts the connection string from
' GetSellaDorConnectionString in front and passes User, Password and DeviceID through untouched,
' so checks and storage happen in the library. The class has no fields and keeps no state between
' calls.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class WorkshopTimeTracking
    Inherits System.Web.Services.WebService

#Region "Booking Positions"

    ''' <summary>
    ''' Beginn and Ende are forwarded with no ordering check here, so an Ende earlier than Beginn
    ''' reaches the library unchanged. GeräteID is an argument separate from the DeviceID sent with
    ''' the credentials.
    ''' </summary>
    <WebMethod()>
    Public Function CreateBookingPosition(ByVal WAID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Database.Insert_Response

        Return quadelio.WorkshopERP.TimeTracking.CreateBookingPosition(GetSellaDorConnectionString,
                                                WAID,
                                                PersonalID,
                                                Beginn,
                                                Ende,
                                                GeräteID,
                                                User,
                                                Password, DeviceID)

    End Function

    ''' <summary>
    ''' Takes the same fields as CreateBookingPosition, except that the record ID replaces WAID. A
    ''' position therefore cannot be moved to another WAID through this call.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateBookingPosition(ByVal ID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response
        Return quadelio.WorkshopERP.TimeTracking.UpdateBookingPosition(GetSellaDorConnectionString,
                                                ID,
                                                PersonalID,
                                                Beginn,
                                                Ende,
                                                GeräteID,
                                                User,
                                                Password,
                                                DeviceID)
    End Function

    ''' <summary>
    ''' Only the position ID is needed, and this layer does not check which WAID the position
    ''' belongs to.
    ''' </summary>
    <WebMethod()>
    Public Function DeleteBookingPosition(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response
        Return quadelio.WorkshopERP.TimeTracking.DeleteBookingPosition(GetSellaDorConnectionString,
                                                ID,
                                                User,
                                                Password,
                                                DeviceID)
    End Function

    ''' <summary>
    ''' Takes both a position ID and a WAID, and the library decides how the two are combined. The
    ''' result is always an array, even for a single match.
    ''' </summary>
    <WebMethod()>
    Public Function GetBookingPositions(ByVal ID As Integer, ByVal WAID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.TimeTracking.BookingPosition_Response()
        Return quadelio.WorkshopERP.TimeTracking.GetBookingPositions(GetSellaDorConnectionString, ID, WAID, User, Password, DeviceID)
    End Function

#End Region

End Class
