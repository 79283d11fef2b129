Imports System.IO
Imports Xunit
Imports quadelio

''' <summary>Faults, workshop orders with documents and positions, time tracking (keys 9500-9599).</summary>
Public Class WorkshopTests
    Inherits OneDatabasePerCall

    ''' <summary>
    ''' IDs of orders on test vehicles or test customers; the cleanup removes child rows through
    ''' these IDs before the order heads.
    ''' </summary>
    Private Const WA As String = "(SELECT ID FROM WerkstattauftragKopf WHERE KFZNr BETWEEN 9500 AND 9599 OR KundenNr BETWEEN 9500 AND 9599)"
    ''' <summary>
    ''' IDs of faults on test vehicles, used the same way for fault child rows.
    ''' </summary>
    Private Const MA As String = "(SELECT ID FROM MangelKopf WHERE KFZNr BETWEEN 9500 AND 9599)"
    ''' <summary>
    ''' Parameters 8001 and 8004 point fault and order documents at these folders. The folders are
    ''' kept across tests, so each document test deletes its own file.
    ''' </summary>
    Private Shared ReadOnly FaultFolder As String = Path.Combine(Path.GetTempPath(), "ws_faultdocs")
    Private Shared ReadOnly OrderFolder As String = Path.Combine(Path.GetTempPath(), "ws_orderdocs")

    Public Sub New()
        Directory.CreateDirectory(FaultFolder)
        Directory.CreateDirectory(OrderFolder)
        ' Children are deleted before heads: documents, free fields, positions, wages, time
        ' entries and movements all go before WerkstattauftragKopf. The seed adds staff 9500 and
        ' 9501, customer 9500, and vehicle 9500, which belongs to customer 9500 and has mileage
        ' 20500. It also adds stocked articles 9500 and 9502, no-stock article 9501, and receipts
        ' in store WS of 10 units of 9500 and 2 units of 9502.
        TestDatabase.Execute(
            "DELETE FROM MangelDokumente WHERE MAID IN " & MA, "DELETE FROM MangelFreifelder WHERE MAID IN " & MA,
            "DELETE FROM MangelKopf WHERE KFZNr BETWEEN 9500 AND 9599",
            "DELETE FROM AbfahrtskontrollePositionen WHERE AbfahrtskontrolleID IN (SELECT ID FROM AbfahrtskontrolleKopf WHERE KFZNr BETWEEN 9500 AND 9599)",
            "DELETE FROM AbfahrtskontrolleKopf WHERE KFZNr BETWEEN 9500 AND 9599",
            "DELETE FROM WerkstattauftragDokumente WHERE WAID IN " & WA, "DELETE FROM WerkstattauftragFreifelder WHERE WAID IN " & WA,
            "DELETE FROM WerkstattauftragPositionen WHERE WAID IN " & WA, "DELETE FROM WerkstattauftragLohn WHERE WAID IN " & WA,
            "DELETE FROM Zeiterfassung WHERE WAID IN " & WA, "DELETE FROM Lagerbewegungen WHERE ArtikelID BETWEEN 9500 AND 9599",
            "DELETE FROM WerkstattauftragKopf WHERE KFZNr BETWEEN 9500 AND 9599 OR KundenNr BETWEEN 9500 AND 9599",
            "DELETE FROM Artikel WHERE ID BETWEEN 9500 AND 9599", "DELETE FROM Personal WHERE ID BETWEEN 9500 AND 9599",
            "DELETE FROM Fahrzeuge WHERE KFZNr BETWEEN 9500 AND 9599", "DELETE FROM Kunden WHERE KundenNr BETWEEN 9500 AND 9599",
            "DELETE FROM Parameter WHERE ParameterNr IN (8001, 8004)",
            "INSERT INTO Parameter (ParameterNr, Aktiviert, Text) VALUES (8001, 1, '" & FaultFolder & "'), (8004, 1, '" & OrderFolder & "')",
            "INSERT INTO Personal (ID, FahrerNr, FahrerName) VALUES (9500, 'P9500', 'WS Monteur'), (9501, 'P9501', 'WS Fahrer')",
            "INSERT INTO Kunden (KundenNr, DebitorNr, Firma) VALUES (9500, 'D9500', 'WS Kunde')",
            "INSERT INTO Fahrzeuge (KFZNr, Kennzeichen, Zulassung, Kilometerstand, KundenNr) VALUES (9500, 'WS-9500', '2020-05-01', 20500, 9500)",
            "INSERT INTO Artikel (ID, ArtikelNr, Artikelbez, Mengeneinheit, keinLager) VALUES (9500, 'A9500', 'Bremsbelag', 'Stk', 0), (9501, 'A9501', 'Öl', 'l', 1), (9502, 'A9502', 'Filter', 'Stk', 0)",
            "INSERT INTO Lagerbewegungen (Bewegart, ArtikelID, Menge, [E-Preis], Lagerstelle, Datum) VALUES (1, 9500, 10, 2, 'WS', '2024-01-01'), (1, 9502, 2, 5, 'WS', '2024-01-01')")
    End Sub

    ''' <summary>
    ''' Each helper wraps a fresh Database from Db(), disposed after the test.
    ''' </summary>
    Private Function F() As WorkshopERP.Faults
        Return New WorkshopERP.Faults(Db())
    End Function
    Private Function O() As WorkshopERP.Orders
        Return New WorkshopERP.Orders(Db())
    End Function
    Private Function T() As WorkshopERP.TimeTracking
        Return New WorkshopERP.TimeTracking(Db())
    End Function

    ''' <summary>
    ''' Creates an order for a vehicle (customer 0) or, when called with (0, kundenNr), for a
    ''' customer with no vehicle. 610 is the success code and Identity the order ID.
    ''' </summary>
    Private Function NewOrder(Optional kfzNr As Integer = 9500, Optional kundenNr As Integer = 0) As Integer
        Dim r = O().CreateOrder(kfzNr, kundenNr, "WA1", "Inspektion", 20100, 1, "", "", "", #3/1/2024#, 60, False, False, 9500,
                                #3/4/2024 8:00:00 AM#, #3/4/2024 4:00:00 PM#, False, "Halle", "ws")
        Assert.Equal(610, r.MessageID)
        Return CInt(r.Identity)
    End Function

    ''' <summary>
    ''' Skips the status entry at index 0 and keeps the order of the rest, so the assertions also
    ''' check sorting.
    ''' </summary>
    Private Shared Function Ids(Of TItem)(list As TItem(), id As Func(Of TItem, Integer)) As List(Of Integer)
        Return list.Skip(1).Select(id).ToList()
    End Function

    <Fact>
    Public Sub FaultsCreateReadUpdateListDelete()
        ' PersonalID 9500 and FahrerID 9501 are passed; 600 is the create code.
        Dim c = F().CreateFault(9500, "M2", "Bremse", 20100, 1, #3/1/2024#, 30, False, Nothing, 9500, 9501, "hoch", "ws")
        Assert.Equal(600, c.MessageID)
        Dim id = CInt(c.Identity)
        Dim faults = F()
        Dim otherRequest As New WorkshopERP.Faults(TestDatabase.Ended())
        Dim d = faults.GetDetails(id, "ws")
        Assert.Equal(605, d.MessageID)
        ' Names and the plate are joined from staff and vehicle rows.
        Assert.Equal({"WS-9500", "WS Monteur", "WS Fahrer", "km"}, {d.Kennzeichen, d.PersonalName, d.FahrerName, d.LauflFormat})
        ' Fahrleistung is the vehicle's current mileage of 20500, not the 20100 recorded on the
        ' fault.
        Assert.Equal(20500, d.Fahrleistung)
        Assert.False(d.Erledigt)
        Assert.Equal(606, faults.GetDetails(-1, "ws").MessageID)

        Dim other = CInt(F().CreateFault(9500, "M1", "Licht", 20200, 1, #3/2/2024#, 10, False, Nothing, 9500, 9500, "", "ws").Identity)
        Dim open = F().GetList("MNr", "ws", True, False, 9500)
        Assert.Equal(603, open(0).MessageID)
        ' Sorted by MNr, M1 (other) comes before M2 even though it was created later.
        Assert.Equal({other, id}, Ids(open, Function(x) x.MangelID))
        ' Asking for closed faults when none are closed returns 604.
        Assert.Equal(604, F().GetList("", "ws", False, True, 9500)(0).MessageID)
        ' A departure control on vehicle 9500 whose task 9500 found both faults: the lowest open one answers.
        TestDatabase.Execute("INSERT INTO AbfahrtskontrolleKopf (PersonalNr, KFZNr, Kontrolldatum) VALUES (9500, 9500, '2024-03-01')",
                             "INSERT INTO AbfahrtskontrollePositionen (AbfahrtskontrolleID, AbfahrtskontrolleAufgabeID, MangelID) SELECT ID, 9500, " & id &
                             " FROM AbfahrtskontrolleKopf WHERE KFZNr=9500 UNION ALL SELECT ID, 9500, " & other & " FROM AbfahrtskontrolleKopf WHERE KFZNr=9500")
        ' id was created before other, so it is the lower ID.
        Assert.Equal(id, F().GetDetailsByDC(9500, 9500, "ws").MangelID)

        ' Erledigt True with date 3/5 closes fault id.
        Assert.Equal(601, F().UpdateFault(id, 9500, "M2", "Bremse", 20100, 1, #3/1/2024#, 30, True, #3/5/2024#, 9500, 9501, "hoch", "ws").MessageID)
        Assert.Equal({other}, Ids(F().GetList("Datum", "ws", True, False, 9500), Function(x) x.MangelID))
        Dim byDC = F().GetDetailsByDC(9500, 9500, "ws")
        ' With id closed, the same task now answers with the remaining open fault.
        Assert.Equal({605, other}, {byDC.MessageID, byDC.MangelID})
        ' Task 9501 has no positions, so the answer is 606.
        Assert.Equal(606, F().GetDetailsByDC(9500, 9501, "ws").MessageID)
        Dim closed = F().GetList("Datum", "ws", False, True, 9500)
        Assert.Equal({id}, Ids(closed, Function(x) x.MangelID))
        Assert.Equal(#3/5/2024#, closed(1).ErledigtDatum)
        ' With neither filter flag set, both faults are listed, sorted by date: id (3/1) before
        ' other (3/2).
        Assert.Equal({id, other}, Ids(F().GetList("Datum", "ws", False, False, 9500), Function(x) x.MangelID))
        ' No vehicle filter here, so other faults may appear and Contains is used.
        Assert.Contains(id, Ids(F().GetList("Kennzeichen", "ws"), Function(x) x.MangelID))

        TestDatabase.Execute("INSERT INTO MangelFreifelder (MAID, Freifeld0) VALUES (" & id & ", 'x')",
                             "INSERT INTO MangelDokumente (MAID, Bezeichnung, Pfad) VALUES (" & id & ", 'd', 'p')")
        ' Deleting a fault also removes its free fields and documents; the sum of the three counts
        ' must be 0.
        Assert.Equal(602, F().DeleteFault(id, "ws").MessageID)
        Assert.Equal(0L, CLng(Value("SELECT (SELECT COUNT(*) FROM MangelKopf WHERE ID=" & id & ") + (SELECT COUNT(*) FROM MangelFreifelder WHERE MAID=" & id &
                                    ") + (SELECT COUNT(*) FROM MangelDokumente WHERE MAID=" & id & ")")))
    End Sub

    <Fact>
    Public Sub FaultDocumentsCreateListUpdateDelete()
        Dim maid = CInt(F().CreateFault(9500, "M", "", 0, 1, #3/1/2024#, 0, False, Nothing, 9500, 0, "", "ws").Identity)
        ' The content is given as Base64 and stored as a file under FaultFolder, as the Pfad check
        ' below shows.
        Dim c = F().CreateFaultDocument(maid, "Foto", "m" & maid & ".txt", 9500, #3/1/2024#, "aGFsbG8=", "ws")
        Assert.Equal(600, c.MessageID)
        Dim faults = F()
        ' With the flag False the listing returns the content; the later call with True returns an
        ' empty Base64Stream.
        Dim docs = faults.GetFaultDocuments(0, maid, False, "ws")
        Assert.Equal(603, docs(0).MessageID)
        Assert.Equal({"Foto", "WS Monteur", "aGFsbG8="}, {docs(1).Bezeichnung, docs(1).PersonalName, docs(1).Base64Stream})
        Assert.StartsWith(FaultFolder, docs(1).Pfad)

        ' Switching the staff member to 9501 changes the PersonalName that is read back.
        Assert.Equal(601, faults.UpdateFaultDocument(CInt(c.Identity), "Neu", 9501, #3/2/2024#, "ws").MessageID)
        Dim one = F().GetFaultDocuments(CInt(c.Identity), 0, True, "ws")
        Assert.Equal({"Neu", "WS Fahrer", ""}, {one(1).Bezeichnung, one(1).PersonalName, one(1).Base64Stream})
        Assert.Equal(602, F().DeleteFaultDocument(CInt(c.Identity), "ws").MessageID)
        ' After the delete, the fault has no documents and the list returns 604.
        Assert.Equal(604, F().GetFaultDocuments(0, maid, True, "ws")(0).MessageID)
        ' Removes the file from the shared folder; File.Delete does nothing if it is already gone.
        File.Delete(docs(1).Pfad)
    End Sub

    <Fact>
    Public Sub OrdersCreateReadUpdateList()
        Dim id = NewOrder()
        Dim d = O().GetDetails(id, "ws")
        Assert.Equal(615, d.MessageID)
        ' The appointment times are returned exactly as passed to NewOrder.
        Assert.Equal(#3/4/2024 8:00:00 AM#, d.TerminVon)
        Assert.Equal(#3/4/2024 4:00:00 PM#, d.TerminBis)
        Assert.Equal(#5/1/2020#, d.Zulassung)
        ' Firma and, below, KundenNr 9500 come through the vehicle's customer, although the order
        ' was created with customer 0.
        Assert.Equal({"WS-9500", "WS Monteur", "WS Kunde", "Halle", "Eigenauftrag"}, {d.Kennzeichen, d.PersonalName, d.Firma, d.Standort, d.Auftragsart})
        Assert.Equal(9500, d.KundenNr)
        ' No positions yet, so the total is 0.
        Assert.Equal(0.0, d.Summe)
        Assert.Equal(616, O().GetDetails(-1, "ws").MessageID)

        Dim forCustomer = NewOrder(0, 9500)
        ' Filtering by customer 9500 returns both the vehicle order and the customer-only order,
        ' in ID order.
        Dim open = O().GetList("ID", "ws", True, False, 0, 9500)
        Assert.Equal(613, open(0).MessageID)
        Assert.Equal({id, forCustomer}, Ids(open, Function(x) x.WAID))
        Assert.Equal(#3/4/2024 4:00:00 PM#, open(1).TerminBis)
        ' The customer-only order has KFZNr 0 and keeps its own WAKundenNr.
        Assert.Equal(0, open(2).KFZNr)
        Assert.Equal(9500, open(2).WAKundenNr)

        ' Same values as NewOrder except that the 13th argument, True, closes the order.
        Assert.Equal(611, O().UpdateOrder(id, 9500, 0, "WA1", "Inspektion", 20100, 1, "", "", "", #3/1/2024#, 60, True, False, 9500,
                                          #3/4/2024 8:00:00 AM#, #3/4/2024 4:00:00 PM#, False, "Halle", "ws").MessageID)
        Assert.Equal({forCustomer}, Ids(O().GetList("ID", "ws", True, False, 0, 9500), Function(x) x.WAID))
        ' The closed filter with vehicle 9500 finds only the updated order.
        Assert.Equal({id}, Ids(O().GetList("ID", "ws", False, True, 9500), Function(x) x.WAID))
        Assert.Equal({id, forCustomer}, Ids(O().GetList("ID", "ws", False, False, 0, 9500), Function(x) x.WAID))
        ' With both vehicle and customer set, only the vehicle order matches, because the customer
        ' order has no vehicle.
        Assert.Equal({id}, Ids(O().GetList("ID", "ws", False, False, 9500, 9500), Function(x) x.WAID))
        ' The full state with vehicle and customer keeps both.
        Assert.Equal(611, O().UpdateOrder(id, 9500, 9500, "WA1", "Inspektion", 20100, 1, "", "", "", #3/1/2024#, 60, True, False, 9500,
                                          #3/4/2024 8:00:00 AM#, #3/4/2024 4:00:00 PM#, False, "Halle", "ws").MessageID)
        Assert.Equal(9500, O().GetDetails(id, "ws").WAKundenNr)
    End Sub

    <Fact>
    Public Sub OrderDocumentsCreateListUpdateDelete()
        Dim waid = NewOrder()
        Dim c = O().CreateOrderDocument(waid, "Foto", "w" & waid & ".txt", 9500, #3/1/2024#, "aGFsbG8=", "ws")
        ' Order documents use the order code range: 610 to create, 613 and 614 to list, 611 to
        ' update and 612 to delete.
        Assert.Equal(610, c.MessageID)
        Dim orders = O()
        Dim docs = orders.GetOrderDocuments(0, waid, False, "ws")
        Assert.Equal(613, docs(0).MessageID)
        Assert.Equal({"Foto", "WS Monteur", "aGFsbG8="}, {docs(1).Bezeichnung, docs(1).PersonalName, docs(1).Base64Stream})
        Assert.StartsWith(OrderFolder, docs(1).Pfad)

        Assert.Equal(611, orders.UpdateOrderDocument(CInt(c.Identity), "Neu", 9501, #3/2/2024#, "ws").MessageID)
        Dim one = O().GetOrderDocuments(CInt(c.Identity), 0, True, "ws")
        Assert.Equal({"Neu", "WS Fahrer"}, {one(1).Bezeichnung, one(1).PersonalName})
        Assert.Equal(612, O().DeleteOrderDocument(CInt(c.Identity), "ws").MessageID)
        Assert.Equal(614, O().GetOrderDocuments(0, waid, True, "ws")(0).MessageID)
        ' Removes the file from the shared order folder.
        File.Delete(docs(1).Pfad)
    End Sub

    <Fact>
    Public Sub OrderItemPositionsMoveStockAndRefuseWithoutStock()
        Dim waid = NewOrder()
        ' 4 of the 10 units in WS are taken at 2.5 each, booked as an issue (Bewegart 3) linked to
        ' the order and position.
        Dim stocked = O().CreateOrderItemPosition(waid, 9500, 4, 2.5, "WS", "ws")
        Assert.Equal(620, stocked.MessageID)
        Dim movement = "SELECT Menge FROM Lagerbewegungen WHERE Bewegart=3 AND WAID=" & waid & " AND WAPosID=" & stocked.Identity
        Assert.Equal(4D, CDec(Value(movement)))
        ' Only 6 units remain, so 7 is refused with 623.
        Assert.Equal(623, O().CreateOrderItemPosition(waid, 9500, 7, 2.5, "WS", "ws").MessageID)
        ' A no-stock article takes any quantity and books no movement.
        Dim noStock = O().CreateOrderItemPosition(waid, 9501, 100, 1, "WS", "ws")
        Assert.Equal(620, noStock.MessageID)
        Assert.Equal(0L, CLng(Value("SELECT COUNT(*) FROM Lagerbewegungen WHERE ArtikelID=9501")))

        Dim list = O().GetOrderItemPositions(0, waid, "ws")
        Assert.Equal(613, list(0).MessageID)
        Assert.Equal({"A9500", "Stk", "WS"}, {list(1).ArtikelNr, list(1).Mengeneinheit, list(1).Lagerstelle})
        ' 4 × 2.5 = 10.
        Assert.Equal(10.0, list(1).Gesamtpreis)
        ' The refused 623 call created no position, so the no-stock position comes second.
        Assert.Equal(CInt(noStock.Identity), list(2).PositionID)

        ' 6 left plus the 4 already taken by this position.
        Assert.Equal(621, O().UpdateOrderItemPosition(CInt(stocked.Identity), 9500, 10, 3, "WS", "ws").MessageID)
        ' The position's issue now holds 10.
        Assert.Equal(10D, CDec(Value(movement)))
        ' 11 exceeds the 6 left plus the 4 held, so it is refused.
        Assert.Equal(623, O().UpdateOrderItemPosition(CInt(stocked.Identity), 9500, 11, 3, "WS", "ws").MessageID)
        ' Article 9502 has 2 in WS; the 10 taken of article 9500 do not count for it.
        Assert.Equal(623, O().UpdateOrderItemPosition(CInt(stocked.Identity), 9502, 5, 3, "WS", "ws").MessageID)
        ' Refused updates leave the position at 10 × 3 = 30.
        Assert.Equal(30.0, O().GetOrderItemPositions(CInt(stocked.Identity), 0, "ws")(1).Gesamtpreis)
        ' 30 for the stocked position plus 100 × 1 for the no-stock one.
        Assert.Equal(130.0, O().GetDetails(waid, "ws").Summe)

        ' An order that still has positions is not deleted (617).
        Assert.Equal(617, O().DeleteOrder(waid, "ws").MessageID)
        Assert.Equal(622, O().DeleteOrderItemPosition(CInt(stocked.Identity), "ws").MessageID)
        ' Deleting a position also removes its stock issue.
        Assert.Equal(0L, CLng(Value("SELECT COUNT(*) FROM Lagerbewegungen WHERE WAPosID=" & stocked.Identity)))
        Assert.Equal(622, O().DeleteOrderItemPosition(CInt(noStock.Identity), "ws").MessageID)
        Assert.Equal(614, O().GetOrderItemPositions(0, waid, "ws")(0).MessageID)
    End Sub

    <Fact>
    Public Sub OrderWorkPositionsAndDeleteOrderOnlyWithoutPositions()
        Dim waid = NewOrder()
        Dim c As General.Database.Insert_Response
        ' The position is created under German culture; c is assigned inside the lambda, which
        ' captures the variable.
        InGerman(Sub() c = O().CreateOrderWorkPosition(waid, 9500, #3/2/2024#, 2.5, 40, "ws"))
        Assert.Equal(630, c.MessageID)
        Dim list = O().GetOrderWorkPositions(0, waid, "ws")
        Assert.Equal(613, list(0).MessageID)
        Assert.Equal({"WS Monteur", "Std"}, {list(1).PersonalName, list(1).Mengeneinheit})
        ' 2.5 hours × 40 = 100.
        Assert.Equal(100.0, list(1).Gesamtpreis)
        Assert.Equal(#3/2/2024#, list(1).Datum)
        Assert.Equal(631, O().UpdateOrderWorkPosition(CInt(c.Identity), 9501, #3/3/2024#, 3, 40, "ws").MessageID)
        Dim one = O().GetOrderWorkPositions(CInt(c.Identity), 0, "ws")
        Assert.Equal(9501, one(1).PersonalID)
        ' 3 hours × 40 = 120.
        Assert.Equal(120.0, one(1).Gesamtpreis)
        Assert.Equal(#3/3/2024#, one(1).Datum)

        ' A work position also blocks deleting the order, which therefore still exists.
        Assert.Equal(617, O().DeleteOrder(waid, "ws").MessageID)
        Assert.Equal(615, O().GetDetails(waid, "ws").MessageID)
        Assert.Equal(632, O().DeleteOrderWorkPosition(CInt(c.Identity), "ws").MessageID)
        Assert.Equal(614, O().GetOrderWorkPositions(0, waid, "ws")(0).MessageID)
        TestDatabase.Execute("INSERT INTO WerkstattauftragFreifelder (WAID, Freifeld0) VALUES (" & waid & ", 'x')",
                             "INSERT INTO WerkstattauftragDokumente (WAID, Bezeichnung, Pfad) VALUES (" & waid & ", 'd', 'p')")
        ' Free fields and documents do not block the delete and are removed with the order.
        Assert.Equal(612, O().DeleteOrder(waid, "ws").MessageID)
        Assert.Equal(0L, CLng(Value("SELECT (SELECT COUNT(*) FROM WerkstattauftragKopf WHERE ID=" & waid & ") + (SELECT COUNT(*) FROM WerkstattauftragFreifelder WHERE WAID=" & waid &
                                    ") + (SELECT COUNT(*) FROM WerkstattauftragDokumente WHERE WAID=" & waid & ")")))
    End Sub

    <Fact>
    Public Sub BookingPositionsCreateUpdateListDelete()
        Dim waid = NewOrder()
        Dim times = T()
        Dim otherRequest As New WorkshopERP.TimeTracking(TestDatabase.Ended())
        Dim c As General.Database.Insert_Response
        InGerman(Sub() c = times.CreateBookingPosition(waid, 9500, #3/4/2024 8:00:00 AM#, #3/4/2024 9:00:00 AM#, "dev", "ws"))
        Assert.Equal(670, c.MessageID)
        Dim byOrder = times.GetBookingPositions(0, waid, "ws")
        Assert.Equal(673, byOrder(0).MessageID)
        ' PersonalNr is the staff row's FahrerNr, P9500; GeräteID is the device passed in.
        Assert.Equal({"P9500", "WS Monteur", "dev"}, {byOrder(1).PersonalNr, byOrder(1).PersonalName, byOrder(1).GeräteID})
        Assert.Equal({#3/4/2024 8:00:00 AM#, #3/4/2024 9:00:00 AM#}, {byOrder(1).Beginn, byOrder(1).Ende})
        ' Right after creation IndustrieStd reads 0.0.
        Assert.Equal(0.0, byOrder(1).IndustrieStd)

        InGerman(Sub() Assert.Equal(671, times.UpdateBookingPosition(CInt(c.Identity), 9501, #3/4/2024 8:00:00 AM#, #3/4/2024 10:45:00 AM#, "dev", "ws").MessageID))
        Dim one = T().GetBookingPositions(CInt(c.Identity), 0, "ws")
        ' After the update, 8:00 to 10:45 gives 2.75 hours.
        Assert.Equal(2.75, one(1).IndustrieStd)
        Assert.Equal(9501, one(1).PersonalID)
        Assert.Equal(#3/4/2024 10:45:00 AM#, one(1).Ende)
        ' The unfiltered listing holds other bookings as well, so Contains is used.
        Assert.Contains(CInt(c.Identity), Ids(T().GetBookingPositions(0, 0, "ws"), Function(x) x.Identity))
        Assert.Equal(672, T().DeleteBookingPosition(CInt(c.Identity), "ws").MessageID)
        ' A deleted booking is answered with 674.
        Assert.Equal(674, T().GetBookingPositions(CInt(c.Identity), 0, "ws")(0).MessageID)
    End Sub
End Class
