' Exposes fault records and their attached files as SOAP web methods, each a thin pass-through to
' calls in WorkshopERP.Faults or General.Parameter. Every method puts the connection string from
' GetSellaDorConnectionString in front and forwards the caller's User, Password and DeviceID
' unchanged, so credential checks and database work happen in those library calls, not here. The
' class has no fields and keeps no state between calls. The three list methods differ only in a
' pair of Boolean flags, and the two user-field methods share the form key "frmMAErfassen". Fault
' documents travel as Base64 text in both directions.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
''' <summary>
''' The service namespace and the Basic Profile 1.1 binding shape the generated WSDL. Under that
''' profile web methods may not be overloaded, so each operation needs its own name.
''' ToolboxItem(False) keeps the class out of the designer toolbox.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class WorkshopFaults
    Inherits System.Web.Services.WebService


#Region "Faults"

    ''' <summary>
    ''' Returns the library's Insert_Response directly. Date, Integer and Boolean are non-nullable
    ''' value types, so every one of these fields always carries some value, including ErledigtDatum
    ''' when Erledigt is False.
    ''' </summary>
    <WebMethod()>
    Public Function CreateFault(ByVal KFZNr As Integer, ByVal MNr As String, ByVal MBez As String, ByVal Kilometerstand As Integer, ByVal LauflEinheit As Integer, ByVal Datum As Date, ByVal Zeitvorgabe As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal FahrerID As Integer, ByVal Priorität As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Database.Insert_Response


        ' Argument order must match the library signature exactly. Kilometerstand, LauflEinheit
        ' and Zeitvorgabe are all Integers, so a swapped position would still compile and store
        ' the wrong values.
        Return quadelio.WorkshopERP.Faults.CreateFault(GetSellaDorConnectionString, KFZNr, MNr, MBez, Kilometerstand, LauflEinheit, Datum, Zeitvorgabe, Erledigt, ErledigtDatum, PersonalID, FahrerID, Priorität, User, Password, DeviceID)

    End Function

    ''' <summary>
    ''' Takes the same field set as CreateFault with the record ID in front. It returns a
    ''' General_Response instead of the Insert_Response that CreateFault returns.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateFault(ByVal ID As Integer, ByVal KFZNr As Integer, ByVal MNr As String, ByVal MBez As String, ByVal Kilometerstand As Integer, ByVal LauflEinheit As Integer, ByVal Datum As Date, ByVal Zeitvorgabe As Integer, ByVal Erledigt As Boolean, ByVal ErledigtDatum As Date, ByVal PersonalID As Integer, ByVal FahrerID As Integer, ByVal Priorität As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response

        ' PersonalID and FahrerID are adjacent Integers, so nothing but this listing keeps their
        ' order correct.
        Return quadelio.WorkshopERP.Faults.UpdateFault(GetSellaDorConnectionString,
                                                                          ID,
                                                                          KFZNr,
                                                                          MNr,
                                                                          MBez,
                                                                          Kilometerstand,
                                                                          LauflEinheit,
                                                                          Datum,
                                                                          Zeitvorgabe,
                                                                          Erledigt,
                                                                          ErledigtDatum,
                                                                          PersonalID,
                                                                          FahrerID,
                                                                          Priorität,
                                                                          User,
                                                                          Password,
                                                                          DeviceID)
    End Function

    ''' <summary>
    ''' Only the ID is passed, so whether anything linked to the fault is also affected is decided
    ''' inside the library call.
    ''' </summary>
    <WebMethod()>
    Public Function DeleteFault(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response

        Return quadelio.WorkshopERP.Faults.DeleteFault(GetSellaDorConnectionString,
                                                                          ID,
                                                                          User,
                                                                          Password,
                                                                          DeviceID)
    End Function

    ''' <summary>
    ''' Reads user-field entries for the same form key that UpdateUserFields writes to. The three
    ''' numeric arguments are fixed in code, and the caller cannot change them.
    ''' </summary>
    <WebMethod()>
    Public Function ListUserFields(ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Parameter.UserFields_Response()
        Return quadelio.General.Parameter.ListUserFields(GetSellaDorConnectionString, "frmMAErfassen", 191, 192, 193, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Takes exactly thirty values in fixed positions, grouped by type: Freifeld0 to Freifeld19 are
    ''' String, Freifeld20 to Freifeld24 are Date, and Freifeld25 to Freifeld29 are Boolean. A
    ''' client cannot send only a subset and must supply all thirty on every call.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateUserFields(ByVal MAID As Integer,
                                     ByVal Freifeld0 As String,
                                     ByVal Freifeld1 As String,
                                     ByVal Freifeld2 As String,
                                     ByVal Freifeld3 As String,
                                     ByVal Freifeld4 As String,
                                     ByVal Freifeld5 As String,
                                     ByVal Freifeld6 As String,
                                     ByVal Freifeld7 As String,
                                     ByVal Freifeld8 As String,
                                     ByVal Freifeld9 As String,
                                     ByVal Freifeld10 As String,
                                     ByVal Freifeld11 As String,
                                     ByVal Freifeld12 As String,
                                     ByVal Freifeld13 As String,
                                     ByVal Freifeld14 As String,
                                     ByVal Freifeld15 As String,
                                     ByVal Freifeld16 As String,
                                     ByVal Freifeld17 As String,
                                     ByVal Freifeld18 As String,
                                     ByVal Freifeld19 As String,
                                     ByVal Freifeld20 As Date,
                                     ByVal Freifeld21 As Date,
                                     ByVal Freifeld22 As Date,
                                     ByVal Freifeld23 As Date,
                                     ByVal Freifeld24 As Date,
                                     ByVal Freifeld25 As Boolean,
                                     ByVal Freifeld26 As Boolean,
                                     ByVal Freifeld27 As Boolean,
                                     ByVal Freifeld28 As Boolean,
                                     ByVal Freifeld29 As Boolean,
                                     ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response


        ' The form key matches ListUserFields. "MangelFreifelder" and "MAID" are fixed string
        ' arguments passed with the MAID value. The thirty values then follow in index order and
        ' must line up with the library's parameter list.
        Return quadelio.General.Parameter.UpdateUserFields(GetSellaDorConnectionString,
                                                                                                "frmMAErfassen",
                                                                                                "MangelFreifelder",
                                                                                                "MAID",
                                                                                                MAID,
                                                                                                  Freifeld0,
                                                                          Freifeld1,
                                                                          Freifeld2,
                                                                          Freifeld3,
                                                                          Freifeld4,
                                                                          Freifeld5,
                                                                          Freifeld6,
                                                                          Freifeld7,
                                                                          Freifeld8,
                                                                          Freifeld9,
                                                                          Freifeld10,
                                                                          Freifeld11,
                                                                          Freifeld12,
                                                                          Freifeld13,
                                                                          Freifeld14,
                                                                          Freifeld15,
                                                                          Freifeld16,
                                                                          Freifeld17,
                                                                          Freifeld18,
                                                                          Freifeld19,
                                                                          Freifeld20,
                                                                          Freifeld21,
                                                                          Freifeld22,
                                                                          Freifeld23,
                                                                          Freifeld24,
                                                                          Freifeld25,
                                                                          Freifeld26,
                                                                          Freifeld27,
                                                                          Freifeld28,
                                                                          Freifeld29,
                                                                                                User,
                                                                                                Password,
                                                                                                DeviceID)
    End Function

    ''' <summary>
    ''' KFZNr arrives here as a String, unlike the Integer used by CreateFault, and CInt converts it
    ''' before the call. A non-numeric value throws InvalidCastException, which ASMX returns to the
    ''' client as a SOAP fault. A fractional value such as "3.5" is rounded to 4.
    ''' </summary>
    <WebMethod()>
    Public Function GetFaultsList(ByVal KFZNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.Faults.Fault_Response()

        ' SortByField goes to the library without any check at this layer. The trailing False,
        ' False flags are the only difference from GetFaultsListOpen (True, False) and
        ' GetFaultsListClosed (False, True).
        Return quadelio.WorkshopERP.Faults.GetList(GetSellaDorConnectionString,
                                                                          SortByField,
                                                                          User,
                                                                          Password,
                                                                          DeviceID, False, False, CInt(KFZNr))

    End Function

    <WebMethod()>
    Public Function GetFaultsListOpen(ByVal KFZNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.Faults.Fault_Response()

        ' Passes True, False for the two flags. Otherwise it is identical to GetFaultsList,
        ' including the CInt conversion of KFZNr and its exception on non-numeric input.
        Return quadelio.WorkshopERP.Faults.GetList(GetSellaDorConnectionString,
                                                                          SortByField,
                                                                          User,
                                                                          Password,
                                                                          DeviceID, True, False, CInt(KFZNr))

    End Function

    <WebMethod()>
    Public Function GetFaultsListClosed(ByVal KFZNr As String, ByVal SortByField As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.Faults.Fault_Response()

        ' Passes False, True, the mirror of GetFaultsListOpen. No method in this class sends the
        ' True, True combination.
        Return quadelio.WorkshopERP.Faults.GetList(GetSellaDorConnectionString,
                                                                          SortByField,
                                                                          User,
                                                                          Password,
                                                                          DeviceID, False, True, CInt(KFZNr))

    End Function

    ''' <summary>
    ''' Returns a single Fault_Response by record ID, the same type the list methods return in
    ''' arrays.
    ''' </summary>
    <WebMethod()>
    Public Function GetFaultDetails(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.Faults.Fault_Response

        Return quadelio.WorkshopERP.Faults.GetDetails(GetSellaDorConnectionString,
                                                                          ID,
                                                                          User,
                                                                          Password,
                                                                          DeviceID)

    End Function

    ''' <summary>
    ''' Looks a fault up by KFZNr plus AbfahrtskontrolleAufgabeID instead of by record ID. Both are
    ''' Integers passed in this order, so swapping them compiles but queries the wrong pair.
    ''' </summary>
    <WebMethod()>
    Public Function GetFaultDetailsByDC(ByVal KFZNr As Integer, ByVal AbfahrtskontrolleAufgabeID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.WorkshopERP.Faults.Fault_Response

        Return quadelio.WorkshopERP.Faults.GetDetailsByDC(GetSellaDorConnectionString,
                                                                          KFZNr,
                                                                          AbfahrtskontrolleAufgabeID,
                                                                          User,
                                                                          Password,
                                                                          DeviceID)

    End Function

#End Region

#Region "Mangel_Dateien"

    ''' <summary>
    ''' Attaches a file to the fault given by MAID. The file content arrives as Base64 text in
    ''' Base64Stream and is handed on undecoded, so malformed Base64 can only be caught by the
    ''' library call.
    ''' </summary>
    <WebMethod()>
    Public Function CreateFaultDocument(
     ByVal MAID As Integer,
     ByVal Bezeichnung As String,
     ByVal Dateiname As String,
     ByVal PersonalID As Integer,
     ByVal Datum As Date,
    ByVal Base64Stream As String,
     ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Database.Insert_Response


        Return quadelio.WorkshopERP.Faults.CreateFaultDocument(GetSellaDorConnectionString,
                                                    MAID,
                                                        Bezeichnung, Dateiname, PersonalID, Datum,
                                                                                Base64Stream,
                                                                                User, Password, DeviceID)

    End Function

    ''' <summary>
    ''' Changes only Bezeichnung, PersonalID and Datum of an existing document. This method cannot
    ''' replace Dateiname or the file content, so a new file means DeleteFaultDocument followed by
    ''' CreateFaultDocument.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateFaultDocument(
            ByVal ID As Integer,
     ByVal Bezeichnung As String,
     ByVal PersonalID As Integer,
     ByVal Datum As Date,
     ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response


        Return quadelio.WorkshopERP.Faults.UpdateFaultDocument(GetSellaDorConnectionString,
                                      ID,
                                                      Bezeichnung,
                                                        PersonalID,
                                                        Datum,
                                                                                User, Password, DeviceID)

    End Function

    ''' <summary>
    ''' Removes one document by its own ID, not by the MAID of the fault it belongs to.
    ''' </summary>
    <WebMethod()>
    Public Function DeleteFaultDocument(ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.General_Response
        Return quadelio.WorkshopERP.Faults.DeleteFaultDocument(GetSellaDorConnectionString, ID, User, Password, DeviceID)
    End Function

    ''' <summary>
    ''' Accepts both a document ID and a fault MAID, and the library decides how the two are
    ''' combined. NoBase64Stream is forwarded as given. The result is an array of
    ''' Base64File_Response even when only one document matches.
    ''' </summary>
    <WebMethod()>
    Public Function GetFaultDocuments(ByVal ID As Integer,
                                        ByVal MAID As Integer,
                                        ByVal NoBase64Stream As Boolean,
                                        ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As quadelio.General.Files.Base64File_Response()
        Return quadelio.WorkshopERP.Faults.GetFaultDocuments(GetSellaDorConnectionString, ID, MAID, NoBase64Stream, User, Password, DeviceID)

    End Function


#End Region


End Class
