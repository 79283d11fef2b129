' Builds a filtered, sorted SQL query over the abfr_waliste view, checks the calling user's right
' for the chosen list mode, and converts the result rows into an Order_Response array. Element 0
' of the returned array always carries the status (success, no records, permission denied or
' exception), and when rows exist, elements 1 through n hold one order each. The query text is
' built first, then the right is checked, and the database is read only when that check succeeds.
' Every exit path returns an array rather than throwing, so callers always read the status from
' element 0.
Imports Microsoft.Data.SqlClient

Partial Public Class WorkshopERP
    Partial Public Class Orders

        ''' <summary>
        ''' ListClosed takes precedence over ListOpen: if both are True, only the closed list is
        ''' produced. If neither is set, all orders are listed. A KFZNr or KundenNr of zero or less
        ''' means that filter is not applied. SortByField is matched case-sensitively against fixed
        ''' names, and anything unknown falls back to date order.
        ''' </summary>
        Public Function GetList(SortByField As String, User As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0, Optional KundenNr As Integer = 0) As Order_Response()
            ' The registration helper shares this object's database connection and is used only to
            ' check the user's right before the query runs.
            Dim registration As New General.Registration(mydb)
            Dim sSQL As String

            Try
                Dim validation As General.General_Response
                Dim ds As DataTable = Nothing
                Dim rv() As Order_Response
                Dim j As Integer
                Dim rowcount As Integer = 0

                ' The query is assembled as text. KFZNr and KundenNr are Integers, so only numeric
                ' values are ever appended to it.
                sSQL = "SELECT * FROM abfr_waliste"
                ' Closed mode: Erledigt='True' is the WHERE clause, so both optional filters must
                ' be joined with AND.
                If ListClosed = True Then
                    sSQL = sSQL & " WHERE Erledigt='True'"

                    If KFZNr > 0 Then sSQL = sSQL & " AND KFZNr=" & KFZNr
                    ' The customer filter matches either customer column, so an order is found
                    ' whether the number appears as KundenNr or as WAKundenNr. The parentheses
                    ' keep the OR from escaping the preceding AND conditions.
                    If KundenNr > 0 Then sSQL = sSQL & " AND (KundenNr=" & CStr(KundenNr) & " OR WAKundenNr=" & KundenNr & ")"

                    ' Each list mode checks its own right key, so a user may be allowed to see
                    ' open orders but not closed ones.
                    validation = registration.ValidateRight(User, "frmWAListeErledigt")
                Else
                    ' Open mode mirrors closed mode with Erledigt='False'. For example, ListOpen
                    ' with KFZNr=12, KundenNr=7 and an unknown sort gives "SELECT * FROM
                    ' abfr_waliste WHERE Erledigt='False' AND KFZNr=12 AND (KundenNr=7 OR
                    ' WAKundenNr=7) ORDER BY Datum, ID".
                    If ListOpen = True Then
                        sSQL = sSQL & " WHERE Erledigt='False'"

                        If KFZNr > 0 Then sSQL = sSQL & " AND KFZNr=" & KFZNr
                        If KundenNr > 0 Then sSQL = sSQL & " AND (KundenNr=" & CStr(KundenNr) & " OR WAKundenNr=" & KundenNr & ")"

                        validation = registration.ValidateRight(User, "frmWAListeOffen")
                    Else
                        ' With no Erledigt condition there is no WHERE yet. The combined case is
                        ' handled separately so the clause contains exactly one WHERE; the two
                        ' single-filter branches below each start their own WHERE and are reached
                        ' only when at most one filter is positive.
                        If KFZNr > 0 And KundenNr > 0 Then
                            sSQL = sSQL & " WHERE KFZNr=" & KFZNr & " AND (KundenNr=" & CStr(KundenNr) & " OR WAKundenNr=" & KundenNr & ")"
                        Else
                            If KFZNr > 0 Then
                                sSQL = sSQL & " WHERE KFZNr=" & KFZNr
                            End If
                            If KundenNr > 0 Then
                                sSQL = sSQL & " WHERE (KundenNr=" & CStr(KundenNr) & " OR WAKundenNr=" & KundenNr & ")"
                            End If
                        End If

                        ' The all-orders right is checked whether or not any filter was applied.
                        validation = registration.ValidateRight(User, "frmWAListeAlle")
                    End If
                End If
                ' Each sort adds a secondary key so rows with equal primary values still come back
                ' in a stable order. Date-like sorts break ties by ID, and all other sorts break
                ' ties by Datum.
                Select Case SortByField
                    Case "ID" : sSQL = sSQL & " ORDER BY ID, Datum"
                    Case "Fahrleistung" : sSQL = sSQL & " ORDER BY Fahrleistung, Datum"
                    Case "WANr" : sSQL = sSQL & " ORDER BY WANr, Datum"
                    Case "Auftragsart" : sSQL = sSQL & " ORDER BY Auftragsart, Datum"
                    Case "KFZNr" : sSQL = sSQL & " ORDER BY KFZNr, Datum"
                    Case "Kennzeichen" : sSQL = sSQL & " ORDER BY Kennzeichen, Datum"
                    Case "Datum" : sSQL = sSQL & " ORDER BY Datum, ID"
                    Case "Summe" : sSQL = sSQL & " ORDER BY Summe, ID"
                    Case "Erledigt" : sSQL = sSQL & " ORDER BY Erledigt, Datum"
                    ' "Verkauf" sorts by the Exportiert column, the same column that fills the
                    ' Verkauf field below.
                    Case "Verkauf" : sSQL = sSQL & " ORDER BY Exportiert, Datum"
                    Case Else : sSQL = sSQL & " ORDER BY Datum, ID"
                End Select

                ' The query runs only when the right check succeeds. Otherwise the validation
                ' result is passed through unchanged in element 0.
                If validation.IsSuccessful = True Then
                    ds = mydb.FillDataTable(sSQL)

                    ' The row count determines the array size: one status element plus one element
                    ' per row.
                    rowcount = ds.Rows.Count
                    If rowcount > 0 Then
                        ' ReDim with upper bound rowcount gives rowcount + 1 elements
                        ' (0..rowcount). For 5 rows, rv has indexes 0–5, and rv(1)..rv(5) map to
                        ' table rows 0–4.
                        ReDim rv(rowcount)
                        rv(0).IsSuccessful = True
                        ' Str puts a leading space before a non-negative number, so 5 rows yields
                        ' "List successful - Rows: 5".
                        rv(0).Message = "List successful - Rows:" & Str(rowcount)
                        rv(0).MessageID = 613
                        ' The status element gets empty strings in the same text fields that data
                        ' rows fill through ToString. Callers therefore see "" rather than Nothing
                        ' in those fields of element 0. Freifeld20–29 and the non-text fields keep
                        ' their default values.
                        rv(0).Kennzeichen = ""
                        rv(0).Hersteller = ""
                        rv(0).Modell = ""
                        rv(0).FahrgestellNr = ""
                        rv(0).Fahrzeugart = ""
                        rv(0).WANr = ""
                        rv(0).WABez = ""
                        rv(0).LauflFormat = ""
                        rv(0).Auftragsart = ""
                        rv(0).PersonalName = ""
                        rv(0).freiesKennzeichen = ""
                        rv(0).freieZulassung = ""
                        rv(0).freieFahrgestellNr = ""
                        rv(0).DebitorNr = ""
                        rv(0).Firma = ""
                        rv(0).TerminGUID = ""
                        rv(0).Standort = ""
                        rv(0).Freifeld0 = ""
                        rv(0).Freifeld1 = ""
                        rv(0).Freifeld2 = ""
                        rv(0).Freifeld3 = ""
                        rv(0).Freifeld4 = ""
                        rv(0).Freifeld5 = ""
                        rv(0).Freifeld6 = ""
                        rv(0).Freifeld7 = ""
                        rv(0).Freifeld8 = ""
                        rv(0).Freifeld9 = ""
                        rv(0).Freifeld10 = ""
                        rv(0).Freifeld11 = ""
                        rv(0).Freifeld12 = ""
                        rv(0).Freifeld13 = ""
                        rv(0).Freifeld14 = ""
                        rv(0).Freifeld15 = ""
                        rv(0).Freifeld16 = ""
                        rv(0).Freifeld17 = ""
                        rv(0).Freifeld18 = ""
                        rv(0).Freifeld19 = ""

                        ' Loop index j runs from 1 to rowcount and reads table row j - 1. This
                        ' offset keeps element 0 free for the status.
                        For j = 1 To rowcount
                            rv(j).IsSuccessful = True
                            ' Each row element repeats the success status with its own position.
                            ' Row 3 gets "List successful - Row: 3" and MessageID 613, the same ID
                            ' as the header.
                            rv(j).Message = "List successful - Row:" & Str(j)
                            rv(j).MessageID = 613

                            ' Index stores the element's position in the returned array (1-based),
                            ' not the row's position in the table.
                            rv(j).Index = j
                            ' WAID is filled from the ID column with no DBNull check, so every row
                            ' is expected to have an ID.
                            rv(j).WAID = ds.Rows(j - 1).Item("ID")
                            ' Columns guarded by IsDBNull keep the field's default value when the
                            ' database holds NULL, instead of failing the conversion.
                            If Not IsDBNull(ds.Rows(j - 1).Item("KFZNr")) Then
                                rv(j).KFZNr = ds.Rows(j - 1).Item("KFZNr")
                            End If
                            ' ToString turns DBNull into an empty string, so text fields never
                            ' need an explicit null check.
                            rv(j).Kennzeichen = ds.Rows(j - 1).Item("Kennzeichen").ToString
                            rv(j).Hersteller = ds.Rows(j - 1).Item("Hersteller").ToString
                            ' Some field names differ from their columns: Modell reads Typ,
                            ' Fahrzeugart reads Kostenträger, and PersonalName reads FahrerName.
                            rv(j).Modell = ds.Rows(j - 1).Item("Typ").ToString
                            rv(j).FahrgestellNr = ds.Rows(j - 1).Item("FahrgestellNr").ToString
                            If Not IsDBNull(ds.Rows(j - 1).Item("Zulassung")) Then
                                rv(j).Zulassung = ds.Rows(j - 1).Item("Zulassung")
                            End If
                            rv(j).Fahrzeugart = ds.Rows(j - 1).Item("Kostenträger").ToString
                            rv(j).WANr = ds.Rows(j - 1).Item("WANr").ToString
                            rv(j).WABez = ds.Rows(j - 1).Item("WABez").ToString
                            ' Kilometerstand, LauflEinheit, Fahrleistung, Datum, Zeitvorgabe,
                            ' Erledigt, Fremdauftrag, Exportiert, PersonalID, Summe and Gebucht
                            ' are assigned with no DBNull check. A NULL in any of them makes the
                            ' implicit conversion throw, which ends in the general handler with
                            ' MessageID -1 and discards all rows.
                            rv(j).Kilometerstand = ds.Rows(j - 1).Item("Kilometerstand")
                            rv(j).LauflEinheit = ds.Rows(j - 1).Item("LauflEinheit")
                            rv(j).Fahrleistung = ds.Rows(j - 1).Item("Fahrleistung")
                            rv(j).LauflFormat = ds.Rows(j - 1).Item("LauflFormat").ToString
                            rv(j).Datum = ds.Rows(j - 1).Item("Datum")
                            rv(j).Zeitvorgabe = ds.Rows(j - 1).Item("Zeitvorgabe")
                            rv(j).Auftragsart = ds.Rows(j - 1).Item("Auftragsart").ToString
                            rv(j).Erledigt = ds.Rows(j - 1).Item("Erledigt")
                            rv(j).Fremdauftrag = ds.Rows(j - 1).Item("Fremdauftrag")
                            rv(j).Verkauf = ds.Rows(j - 1).Item("Exportiert")
                            rv(j).PersonalID = ds.Rows(j - 1).Item("PersonalID")
                            rv(j).PersonalName = ds.Rows(j - 1).Item("FahrerName").ToString
                            rv(j).freiesKennzeichen = ds.Rows(j - 1).Item("freiesKennzeichen").ToString
                            rv(j).freieZulassung = ds.Rows(j - 1).Item("freieZulassung").ToString
                            rv(j).freieFahrgestellNr = ds.Rows(j - 1).Item("freieFahrgestellNr").ToString
                            If Not IsDBNull(ds.Rows(j - 1).Item("Aktuell")) Then
                                rv(j).Aktuell = ds.Rows(j - 1).Item("Aktuell")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Fremdfahrzeug")) Then
                                rv(j).Fremdfahrzeug = ds.Rows(j - 1).Item("Fremdfahrzeug")
                            End If
                            rv(j).Summe = ds.Rows(j - 1).Item("Summe")
                            ' Both customer numbers are copied separately, so callers can tell
                            ' which column matched the KundenNr filter.
                            If Not IsDBNull(ds.Rows(j - 1).Item("KundenNr")) Then
                                rv(j).KundenNr = ds.Rows(j - 1).Item("KundenNr")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("WAKundenNr")) Then
                                rv(j).WAKundenNr = ds.Rows(j - 1).Item("WAKundenNr")
                            End If
                            rv(j).DebitorNr = ds.Rows(j - 1).Item("DebitorNr").ToString
                            rv(j).Firma = ds.Rows(j - 1).Item("Firma").ToString
                            ' Appointment start and end stay at their default value when no
                            ' appointment is stored.
                            If Not IsDBNull(ds.Rows(j - 1).Item("TerminVon")) Then
                                rv(j).TerminVon = ds.Rows(j - 1).Item("TerminVon")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("TerminBis")) Then
                                rv(j).TerminBis = ds.Rows(j - 1).Item("TerminBis")
                            End If
                            rv(j).Gebucht = ds.Rows(j - 1).Item("Gebucht")
                            rv(j).TerminGUID = ds.Rows(j - 1).Item("TerminGUID").ToString
                            rv(j).Standort = ds.Rows(j - 1).Item("Standort").ToString
                            ' Freifeld0–19 are read as text, with NULL becoming "".
                            rv(j).Freifeld0 = ds.Rows(j - 1).Item("Freifeld0").ToString
                            rv(j).Freifeld1 = ds.Rows(j - 1).Item("Freifeld1").ToString
                            rv(j).Freifeld2 = ds.Rows(j - 1).Item("Freifeld2").ToString
                            rv(j).Freifeld3 = ds.Rows(j - 1).Item("Freifeld3").ToString
                            rv(j).Freifeld4 = ds.Rows(j - 1).Item("Freifeld4").ToString
                            rv(j).Freifeld5 = ds.Rows(j - 1).Item("Freifeld5").ToString
                            rv(j).Freifeld6 = ds.Rows(j - 1).Item("Freifeld6").ToString
                            rv(j).Freifeld7 = ds.Rows(j - 1).Item("Freifeld7").ToString
                            rv(j).Freifeld8 = ds.Rows(j - 1).Item("Freifeld8").ToString
                            rv(j).Freifeld9 = ds.Rows(j - 1).Item("Freifeld9").ToString
                            rv(j).Freifeld10 = ds.Rows(j - 1).Item("Freifeld10").ToString
                            rv(j).Freifeld11 = ds.Rows(j - 1).Item("Freifeld11").ToString
                            rv(j).Freifeld12 = ds.Rows(j - 1).Item("Freifeld12").ToString
                            rv(j).Freifeld13 = ds.Rows(j - 1).Item("Freifeld13").ToString
                            rv(j).Freifeld14 = ds.Rows(j - 1).Item("Freifeld14").ToString
                            rv(j).Freifeld15 = ds.Rows(j - 1).Item("Freifeld15").ToString
                            rv(j).Freifeld16 = ds.Rows(j - 1).Item("Freifeld16").ToString
                            rv(j).Freifeld17 = ds.Rows(j - 1).Item("Freifeld17").ToString
                            rv(j).Freifeld18 = ds.Rows(j - 1).Item("Freifeld18").ToString
                            rv(j).Freifeld19 = ds.Rows(j - 1).Item("Freifeld19").ToString
                            ' Freifeld20–29 are copied as raw values and only when not NULL, so
                            ' their types come from the columns. A NULL leaves the field at its
                            ' default rather than "".
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld20")) Then
                                rv(j).Freifeld20 = ds.Rows(j - 1).Item("Freifeld20")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld21")) Then
                                rv(j).Freifeld21 = ds.Rows(j - 1).Item("Freifeld21")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld22")) Then
                                rv(j).Freifeld22 = ds.Rows(j - 1).Item("Freifeld22")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld23")) Then
                                rv(j).Freifeld23 = ds.Rows(j - 1).Item("Freifeld23")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld24")) Then
                                rv(j).Freifeld24 = ds.Rows(j - 1).Item("Freifeld24")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld25")) Then
                                rv(j).Freifeld25 = ds.Rows(j - 1).Item("Freifeld25")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld26")) Then
                                rv(j).Freifeld26 = ds.Rows(j - 1).Item("Freifeld26")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld27")) Then
                                rv(j).Freifeld27 = ds.Rows(j - 1).Item("Freifeld27")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld28")) Then
                                rv(j).Freifeld28 = ds.Rows(j - 1).Item("Freifeld28")
                            End If
                            If Not IsDBNull(ds.Rows(j - 1).Item("Freifeld29")) Then
                                rv(j).Freifeld29 = ds.Rows(j - 1).Item("Freifeld29")
                            End If
                        Next
                    Else
                        ' An empty result still returns one element, with IsSuccessful True and
                        ' MessageID 614. Callers must check MessageID or the array length, not
                        ' only IsSuccessful, to detect "no rows".
                        ReDim rv(0)
                        rv(0).IsSuccessful = True
                        rv(0).Message = "List successful - No records"
                        rv(0).MessageID = 614
                        rv(0).Kennzeichen = ""
                        rv(0).Hersteller = ""
                        rv(0).Modell = ""
                        rv(0).FahrgestellNr = ""
                        rv(0).Fahrzeugart = ""
                        rv(0).WANr = ""
                        rv(0).WABez = ""
                        rv(0).LauflFormat = ""
                        rv(0).Auftragsart = ""
                        rv(0).PersonalName = ""
                        rv(0).freiesKennzeichen = ""
                        rv(0).freieZulassung = ""
                        rv(0).freieFahrgestellNr = ""
                        rv(0).DebitorNr = ""
                        rv(0).Firma = ""
                        rv(0).TerminGUID = ""
                        rv(0).Standort = ""
                        rv(0).Freifeld0 = ""
                        rv(0).Freifeld1 = ""
                        rv(0).Freifeld2 = ""
                        rv(0).Freifeld3 = ""
                        rv(0).Freifeld4 = ""
                        rv(0).Freifeld5 = ""
                        rv(0).Freifeld6 = ""
                        rv(0).Freifeld7 = ""
                        rv(0).Freifeld8 = ""
                        rv(0).Freifeld9 = ""
                        rv(0).Freifeld10 = ""
                        rv(0).Freifeld11 = ""
                        rv(0).Freifeld12 = ""
                        rv(0).Freifeld13 = ""
                        rv(0).Freifeld14 = ""
                        rv(0).Freifeld15 = ""
                        rv(0).Freifeld16 = ""
                        rv(0).Freifeld17 = ""
                        rv(0).Freifeld18 = ""
                        rv(0).Freifeld19 = ""
                    End If
                Else
                    ' A failed right check returns a single element carrying the validation's own
                    ' success flag, message and ID. No database query is run in this case.
                    ReDim rv(0)
                    rv(0).IsSuccessful = validation.IsSuccessful
                    rv(0).Message = validation.Message
                    rv(0).MessageID = validation.MessageID
                    rv(0).Kennzeichen = ""
                    rv(0).Hersteller = ""
                    rv(0).Modell = ""
                    rv(0).FahrgestellNr = ""
                    rv(0).Fahrzeugart = ""
                    rv(0).WANr = ""
                    rv(0).WABez = ""
                    rv(0).LauflFormat = ""
                    rv(0).Auftragsart = ""
                    rv(0).PersonalName = ""
                    rv(0).freiesKennzeichen = ""
                    rv(0).freieZulassung = ""
                    rv(0).freieFahrgestellNr = ""
                    rv(0).DebitorNr = ""
                    rv(0).Firma = ""
                    rv(0).TerminGUID = ""
                    rv(0).Standort = ""
                    rv(0).Freifeld0 = ""
                    rv(0).Freifeld1 = ""
                    rv(0).Freifeld2 = ""
                    rv(0).Freifeld3 = ""
                    rv(0).Freifeld4 = ""
                    rv(0).Freifeld5 = ""
                    rv(0).Freifeld6 = ""
                    rv(0).Freifeld7 = ""
                    rv(0).Freifeld8 = ""
                    rv(0).Freifeld9 = ""
                    rv(0).Freifeld10 = ""
                    rv(0).Freifeld11 = ""
                    rv(0).Freifeld12 = ""
                    rv(0).Freifeld13 = ""
                    rv(0).Freifeld14 = ""
                    rv(0).Freifeld15 = ""
                    rv(0).Freifeld16 = ""
                    rv(0).Freifeld17 = ""
                    rv(0).Freifeld18 = ""
                    rv(0).Freifeld19 = ""
                End If

                ' On every non-exception path, element 0 holds the status and the array length is
                ' rowcount + 1, or 1 when there are no rows or access is denied.
                Return rv

            Catch ex As SqlException
                ' A fresh one-element array is declared here because rv inside the Try block is
                ' not in scope in the Catch block.
                Dim rv(0) As Order_Response
                rv(0).IsSuccessful = False
                rv(0).Message = ex.Message
                ' MessageID -2 marks a database-side failure. The text is the exception message as
                ' raised.
                rv(0).MessageID = -2
                rv(0).Kennzeichen = ""
                rv(0).Hersteller = ""
                rv(0).Modell = ""
                rv(0).FahrgestellNr = ""
                rv(0).Fahrzeugart = ""
                rv(0).WANr = ""
                rv(0).WABez = ""
                rv(0).LauflFormat = ""
                rv(0).Auftragsart = ""
                rv(0).PersonalName = ""
                rv(0).freiesKennzeichen = ""
                rv(0).freieZulassung = ""
                rv(0).freieFahrgestellNr = ""
                rv(0).DebitorNr = ""
                rv(0).Firma = ""
                rv(0).TerminGUID = ""
                rv(0).Standort = ""
                rv(0).Freifeld0 = ""
                rv(0).Freifeld1 = ""
                rv(0).Freifeld2 = ""
                rv(0).Freifeld3 = ""
                rv(0).Freifeld4 = ""
                rv(0).Freifeld5 = ""
                rv(0).Freifeld6 = ""
                rv(0).Freifeld7 = ""
                rv(0).Freifeld8 = ""
                rv(0).Freifeld9 = ""
                rv(0).Freifeld10 = ""
                rv(0).Freifeld11 = ""
                rv(0).Freifeld12 = ""
                rv(0).Freifeld13 = ""
                rv(0).Freifeld14 = ""
                rv(0).Freifeld15 = ""
                rv(0).Freifeld16 = ""
                rv(0).Freifeld17 = ""
                rv(0).Freifeld18 = ""
                rv(0).Freifeld19 = ""
                Return rv

            Catch ex As Exception
                Dim rv(0) As Order_Response
                rv(0).IsSuccessful = False
                rv(0).Message = ex.Message
                ' MessageID -1 distinguishes general failures from the -2 database errors. The
                ' same blank text fields are set so the error element has the same shape as the
                ' other status elements.
                rv(0).MessageID = -1
                rv(0).Kennzeichen = ""
                rv(0).Hersteller = ""
                rv(0).Modell = ""
                rv(0).FahrgestellNr = ""
                rv(0).Fahrzeugart = ""
                rv(0).WANr = ""
                rv(0).WABez = ""
                rv(0).LauflFormat = ""
                rv(0).Auftragsart = ""
                rv(0).PersonalName = ""
                rv(0).freiesKennzeichen = ""
                rv(0).freieZulassung = ""
                rv(0).freieFahrgestellNr = ""
                rv(0).DebitorNr = ""
                rv(0).Firma = ""
                rv(0).TerminGUID = ""
                rv(0).Standort = ""
                rv(0).Freifeld0 = ""
                rv(0).Freifeld1 = ""
                rv(0).Freifeld2 = ""
                rv(0).Freifeld3 = ""
                rv(0).Freifeld4 = ""
                rv(0).Freifeld5 = ""
                rv(0).Freifeld6 = ""
                rv(0).Freifeld7 = ""
                rv(0).Freifeld8 = ""
                rv(0).Freifeld9 = ""
                rv(0).Freifeld10 = ""
                rv(0).Freifeld11 = ""
                rv(0).Freifeld12 = ""
                rv(0).Freifeld13 = ""
                rv(0).Freifeld14 = ""
                rv(0).Freifeld15 = ""
                rv(0).Freifeld16 = ""
                rv(0).Freifeld17 = ""
                rv(0).Freifeld18 = ""
                rv(0).Freifeld19 = ""
                ' The exception is consumed and reported only through element 0, so callers never
                ' see it thrown.
                Return rv

            End Try
        End Function

    End Class
End Class
