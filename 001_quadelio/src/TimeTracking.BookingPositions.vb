' Records booking positions (rows of the Zeiterfassung table that tie a WAID, a PersonalID, a
' begin and end time and a GeräteID together) and offers create, update, delete and list
' operations on them. Each operation has an instance method that works on the class's mydb and
' first checks the user's right through General.Registration.ValidateRight. Each also has a Shared
' overload for webservice callers that opens its own General.Database from a connection string and
' checks ValidateWebservicePermission with password and device. The overload then calls the
' instance method on a TimeTracking built over that same database and disposes it in Finally.
' Writes require the right "frmWAErfassen" and listing requires "frmWerkstattauftrag", and results
' carry IsSuccessful, Message and MessageID, with -1 and -2 for caught exceptions.
Imports Microsoft.Data.SqlClient

Partial Public Class WorkshopERP
    Partial Public Class TimeTracking

        ''' <summary>
        ''' Inserts one row and reports its new key in Identity. Dates are written in the "s"
        ''' pattern yyyy-MM-ddTHH:mm:ss, which is independent of the current culture, and each
        ''' single quote in a string value is doubled, so a GeräteID of a'b is sent as a''b. The
        ''' insert writes no IndustrieStd value; only UpdateBookingPosition computes it.
        ''' </summary>
        Function CreateBookingPosition(ByVal WAID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String) As General.Database.Insert_Response
            ' ret starts as a default structure; every branch below sets its three status fields
            ' before it is returned.
            Dim ret As General.Database.Insert_Response, reg As New General.Registration(mydb)

            Try
                '---- Start: Is the User permitted to do this?
                Dim [return] As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                '---- End: Is the User permitted to do this?
                If [return].IsSuccessful = True Then
                    Dim sql As String = "INSERT INTO Zeiterfassung (WAID, PersonalID, Beginn, Ende, GeräteID, LetzterZugriff_Benutzer, LetzterZugriff_Datum) " & _
                                        "VALUES ('" & WAID & "', '" & PersonalID & "', '" & Beginn.ToString("s") & "', '" & Ende.ToString("s") & "', '" & Replace(GeräteID, "'", "''") & "', '" & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"
                    [return] = mydb.ExecuteSQL(sql)
                    ' The identity query runs right after the insert through the same mydb, so it
                    ' reads the key generated by that insert; the reader is read once and closed
                    ' right after.
                    Dim rec As OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    rec.Read()
                    ' The key is copied only when the insert reported success; otherwise Identity
                    ' keeps its default of 0.
                    If [return].IsSuccessful = True Then ret.Identity = rec.Item("ID")
                    rec.Close()

                    If [return].IsSuccessful = True Then
                        ret.IsSuccessful = True
                        ret.Message = "Booking Position successfully created"
                        ret.MessageID = 670     'Booking Position successfully created
                    Else
                        ' A failed ExecuteSQL passes its own Message and MessageID to the caller
                        ' instead of a fixed text.
                        ret.IsSuccessful = [return].IsSuccessful
                        ret.Message = [return].Message
                        ret.MessageID = [return].MessageID
                    End If
                Else
                    ret.IsSuccessful = [return].IsSuccessful
                    ret.Message = [return].Message
                    ret.MessageID = [return].MessageID
                End If
            Catch ex As SqlException
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -2      'SQL Exception
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Webservice entry for create: both the webservice permission here and ValidateRight
        ''' inside the instance method must succeed. mydb is disposed in Finally on every path,
        ''' including after an exception.
        ''' </summary>
        Shared Function CreateBookingPosition(ByVal ConnectionString As String, ByVal WAID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.Database.Insert_Response
            ' myTimeTracking shares this mydb, so the insert and the identity query run on the
            ' database opened here.
            Dim ret As General.Database.Insert_Response, mydb As New General.Database(ConnectionString), reg As New General.Registration(mydb), myTimeTracking As New TimeTracking(mydb)
            Try
                Dim return1 As General.General_Response = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If return1.IsSuccessful = True Then
                    ret = myTimeTracking.CreateBookingPosition(WAID, PersonalID, Beginn, Ende, GeräteID, User)
                Else
                    ret.IsSuccessful = return1.IsSuccessful
                    ret.Message = return1.Message
                    ret.MessageID = return1.MessageID
                End If
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            Finally
                mydb.Dispose()
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Rewrites person, times, device and audit fields of one row, then reads the row back and
        ''' stores IndustrieStd, the duration in hours, with a second UPDATE. WAID is not changed.
        ''' The outcome reported is that of the last UPDATE executed.
        ''' </summary>
        Function UpdateBookingPosition(ByVal ID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String) As General.General_Response
            Dim ret As General.General_Response, reg As New General.Registration(mydb)

            Try
                '---- Start: Is the User permitted to do this?
                Dim [return] As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                '---- End: Is the User permitted to do this?
                If [return].IsSuccessful = True Then
                    Dim sql As String = "UPDATE Zeiterfassung SET PersonalID='" & PersonalID & "', Beginn='" & Beginn.ToString("s") & "', Ende='" & Ende.ToString("s") & "', GeräteID='" & Replace(GeräteID, "'", "''") & " ', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' " & _
                                        "WHERE ID=" & ID
                    [return] = mydb.ExecuteSQL(sql)
                    '<---- 20131212
                    sql = "SELECT * FROM Zeiterfassung " & _
                          "WHERE ID=" & ID
                    ' The stored row is read rather than the Beginn and Ende arguments, so
                    ' IndustrieStd follows what the database kept. If no row has this ID, or
                    ' either value is not a date, no hours are written and [return] keeps the
                    ' result of the first UPDATE.
                    Dim rec As OleDb.OleDbDataReader = mydb.FillSqlDataReader(sql)
                    If rec.HasRows Then
                        rec.Read()
                        If IsDate(rec.Item("Beginn")) And IsDate(rec.Item("Ende")) Then
                            ' Whole minutes divided by 60. For
                            ' example, 08:00 to 10:45 is 165 minutes, which gives 2.75, and 08:00
                            ' to 08:10 gives 0.1666…, which rounds to 0.17. If Ende is before
                            ' Beginn, the result is negative.
                            Dim ExactHours As Double = DateDiff(DateInterval.Minute, rec.Item("Beginn"), rec.Item("Ende")) / 60
                            rec.Close()
                            Dim Hours As Double = Math.Round(ExactHours, 2)
                            ' Hours is turned into text by the current culture; replacing a comma
                            ' with a dot makes a value shown as 2,75 reach SQL as 2.75.
                            sql = "UPDATE Zeiterfassung SET IndustrieStd='" & Replace(Hours, ",", ".") & " ', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' " & _
                                        "WHERE ID=" & ID
                            ' This overwrites [return], so a failure here is reported even when
                            ' the first UPDATE succeeded.
                            [return] = mydb.ExecuteSQL(sql)
                        End If
                    End If
                    '---- 20131212
                    If [return].IsSuccessful = True Then
                        ret.IsSuccessful = True
                        ret.Message = "Booking Position successfully updated"
                        ret.MessageID = 671     'Booking Position successfully updated
                    Else
                        ret.IsSuccessful = [return].IsSuccessful
                        ret.Message = [return].Message
                        ret.MessageID = [return].MessageID
                    End If
                Else
                    ret.IsSuccessful = [return].IsSuccessful
                    ret.Message = [return].Message
                    ret.MessageID = [return].MessageID
                End If
            Catch ex As SqlException
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -2      'SQL Exception
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Webservice entry for update, following the same permission check, delegation and
        ''' disposal as the shared create.
        ''' </summary>
        Shared Function UpdateBookingPosition(ByVal ConnectionString As String, ByVal ID As Integer, ByVal PersonalID As Integer, ByVal Beginn As Date, ByVal Ende As Date, ByVal GeräteID As String, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
            Dim ret As General.General_Response, mydb As New General.Database(ConnectionString), reg As New General.Registration(mydb), myTimeTracking As New TimeTracking(mydb)
            Try
                Dim return1 As General.General_Response = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If return1.IsSuccessful = True Then
                    ret = myTimeTracking.UpdateBookingPosition(ID, PersonalID, Beginn, Ende, GeräteID, User)
                Else
                    ret.IsSuccessful = return1.IsSuccessful
                    ret.Message = return1.Message
                    ret.MessageID = return1.MessageID
                End If
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            Finally
                mydb.Dispose()
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Deletes one row by key. Str puts a leading space before non-negative numbers, so ID 5
        ''' yields "WHERE ID= 5", which SQL accepts.
        ''' </summary>
        Function DeleteBookingPosition(ByVal ID As Integer, ByVal User As String) As General.General_Response
            Dim ret As General.General_Response, reg As New General.Registration(mydb)

            Try
                '---- Start: Is the User permitted to do this?
                Dim [return] As General.General_Response = reg.ValidateRight(User, "frmWAErfassen")
                '---- End: Is the User permitted to do this?
                If [return].IsSuccessful = True Then
                    Dim sql As String = "DELETE FROM Zeiterfassung " & _
                                        "WHERE ID=" & Str(ID)
                    [return] = mydb.ExecuteSQL(sql)
                    If [return].IsSuccessful = True Then
                        ret.IsSuccessful = True
                        ret.Message = "Booking Position successfully deleted"
                        ret.MessageID = 672     'Booking Position successfully deleted
                    Else
                        ret.IsSuccessful = [return].IsSuccessful
                        ret.Message = [return].Message
                        ret.MessageID = [return].MessageID
                    End If
                Else
                    ret.IsSuccessful = [return].IsSuccessful
                    ret.Message = [return].Message
                    ret.MessageID = [return].MessageID
                End If
            Catch ex As SqlException
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -2      'SQL Exception
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Webservice entry for delete, with the same permission check, delegation and disposal as
        ''' the other shared overloads.
        ''' </summary>
        Shared Function DeleteBookingPosition(ByVal ConnectionString As String, ByVal ID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As General.General_Response
            Dim ret As General.General_Response, mydb As New General.Database(ConnectionString), reg As New General.Registration(mydb), myTimeTracking As New TimeTracking(mydb)
            Try
                Dim return1 As General.General_Response = reg.ValidateWebservicePermission(User, Password, "frmWAErfassen", DeviceID)
                If return1.IsSuccessful = True Then
                    ret = myTimeTracking.DeleteBookingPosition(ID, User)
                Else
                    ret.IsSuccessful = return1.IsSuccessful
                    ret.Message = return1.Message
                    ret.MessageID = return1.MessageID
                End If
            Catch ex As Exception
                ret.IsSuccessful = False
                ret.Message = ex.Message
                ret.MessageID = -1      'General Exception
            Finally
                mydb.Dispose()
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' One shape serves both as the status header at index 0 and as each data row of
        ''' GetBookingPositions, so status and row fields live side by side.
        ''' </summary>
        Structure BookingPosition_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            ''' <summary>
            ''' Index is the row's position in the returned array, starting at 1; the header leaves
            ''' it at 0.
            ''' </summary>
            Dim Index As Integer
            Dim Identity As Integer
            Dim PersonalID As Integer
            Dim PersonalNr As String
            Dim PersonalName As String
            Dim WAID As Integer
            Dim Beginn As Date
            Dim Ende As Date
            ''' <summary>
            ''' Holds the hours as last computed by UpdateBookingPosition.
            ''' </summary>
            Dim IndustrieStd As Double
            Dim GeräteID As String
        End Structure
        ''' <summary>
        ''' Returns a header element plus one element per matching row. WAID &gt; 0 takes
        ''' precedence, then ID &gt; 0, else every row is listed; with ID 5 and WAID 12 only rows of
        ''' WAID 12 come back. Rows are sorted by Beginn in all three cases.
        ''' </summary>
        Function GetBookingPositions(ByVal ID As Integer, ByVal WAID As Integer, ByVal User As String) As BookingPosition_Response()
            Dim ret() As BookingPosition_Response, reg As New General.Registration(mydb)
            Try
                Dim sql As String
                ' The SQL text is built before the right is checked but is run only when the check
                ' succeeds.
                If WAID > 0 Then
                    ' The LEFT OUTER JOIN keeps entries whose PersonalID has no Personal row;
                    ' FahrerNr and FahrerName are then null.
                    sql = "SELECT Zeiterfassung.*, Personal.FahrerNr, Personal.FahrerName " & _
                          "FROM Zeiterfassung LEFT OUTER JOIN " & _
                          "Personal ON Zeiterfassung.PersonalID = Personal.ID " & _
                          "WHERE Zeiterfassung.WAID=" & Str(WAID) & _
                          " ORDER BY Zeiterfassung.Beginn"
                ElseIf ID > 0 Then
                    sql = "SELECT Zeiterfassung.*, Personal.FahrerNr, Personal.FahrerName " & _
                          "FROM Zeiterfassung LEFT OUTER JOIN " & _
                          "Personal ON Zeiterfassung.PersonalID = Personal.ID " & _
                          "WHERE Zeiterfassung.ID=" & Str(ID) & _
                          " ORDER BY Zeiterfassung.Beginn"
                Else
                    sql = "SELECT Zeiterfassung.*, Personal.FahrerNr, Personal.FahrerName " & _
                          "FROM Zeiterfassung LEFT OUTER JOIN " & _
                          "Personal ON Zeiterfassung.PersonalID = Personal.ID " & _
                          "ORDER BY Zeiterfassung.Beginn"
                End If
                '---- Start: Is the User permitted to do this?
                Dim [return] As General.General_Response = reg.ValidateRight(User, "frmWerkstattauftrag")
                '---- End: Is the User permitted to do this?
                If [return].IsSuccessful = True Then
                    Dim dt As DataTable = mydb.FillDataTable(sql)

                    If dt.Rows.Count > 0 Then
                        ' ReDim takes an upper bound, so n rows give n+1 elements: 3 rows give
                        ' ret(0) to ret(3), and ret(3) is filled from dt.Rows(2).
                        ReDim ret(dt.Rows.Count)
                        ret(0).IsSuccessful = True
                        ' Str adds a leading space, so the message reads "List successful - Rows:
                        ' 3".
                        ret(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
                        ret(0).MessageID = 673  'List successful - Rows
                        ' String fields of the structure default to Nothing; the header sets them
                        ' to "" so callers get empty text.
                        ret(0).PersonalNr = ""
                        ret(0).PersonalName = ""
                        ret(0).GeräteID = ""
                        For pos As Integer = 1 To dt.Rows.Count
                            ret(pos).IsSuccessful = True
                            ret(pos).Message = "List successful - Row:" & Str(pos)
                            ret(pos).MessageID = 673    'List successful - Row
                            ret(pos).Index = pos
                            ret(pos).Identity = dt.Rows(pos - 1).Item("ID")
                            ret(pos).PersonalID = dt.Rows(pos - 1).Item("PersonalID")
                            ' ToString turns a null from the outer join into "". Columns read
                            ' without ToString, such as IndustrieStd, are assigned directly, so a
                            ' null in one of them raises an exception that ends in the catch below
                            ' with a single error element.
                            ret(pos).PersonalNr = dt.Rows(pos - 1).Item("FahrerNr").ToString
                            ret(pos).PersonalName = dt.Rows(pos - 1).Item("FahrerName").ToString
                            ret(pos).WAID = dt.Rows(pos - 1).Item("WAID")
                            ret(pos).Beginn = dt.Rows(pos - 1).Item("Beginn")
                            ret(pos).Ende = dt.Rows(pos - 1).Item("Ende")
                            ret(pos).IndustrieStd = dt.Rows(pos - 1).Item("IndustrieStd")
                            ret(pos).GeräteID = dt.Rows(pos - 1).Item("GeräteID").ToString
                        Next pos
                    Else
                        ' No rows still counts as success; callers must read MessageID, since a
                        ' one-element array also appears on refusal and on exceptions.
                        ReDim ret(0)
                        ret(0).IsSuccessful = True
                        ret(0).Message = "List successful - No records"
                        ret(0).MessageID = 674  'List successful - No records
                        ret(0).PersonalNr = ""
                        ret(0).PersonalName = ""
                        ret(0).GeräteID = ""
                    End If
                Else
                    ReDim ret(0)
                    ret(0).IsSuccessful = [return].IsSuccessful
                    ret(0).Message = [return].Message
                    ret(0).MessageID = [return].MessageID
                    ret(0).PersonalNr = ""
                    ret(0).PersonalName = ""
                    ret(0).GeräteID = ""
                End If
            Catch ex As SqlException
                ' On any exception, a partly filled array is dropped and replaced by a single
                ' error element.
                ReDim ret(0)
                ret(0).IsSuccessful = False
                ret(0).Message = ex.Message
                ret(0).MessageID = -2   'SQL Exception
                ret(0).PersonalNr = ""
                ret(0).PersonalName = ""
                ret(0).GeräteID = ""
            Catch ex As Exception
                ReDim ret(0)
                ret(0).IsSuccessful = False
                ret(0).Message = ex.Message
                ret(0).MessageID = -1       'General Exception
                ret(0).PersonalNr = ""
                ret(0).PersonalName = ""
                ret(0).GeräteID = ""
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Webservice entry for listing, checked against the read right. Its result has the same
        ''' layout as the instance method, so a refused permission or an exception yields exactly
        ''' one element with the status in ret(0).
        ''' </summary>
        Shared Function GetBookingPositions(ByVal ConnectionString As String, ByVal ID As Integer, ByVal WAID As Integer, ByVal User As String, ByVal Password As String, ByVal DeviceID As String) As BookingPosition_Response()
            Dim mydb As New General.Database(ConnectionString), reg As New General.Registration(mydb), myTimeTracking As New TimeTracking(mydb)
            Try
                'Check permission
                Dim return1 As General.General_Response = reg.ValidateWebservicePermission(User, Password, "frmWerkstattauftrag", DeviceID)
                Dim ret() As BookingPosition_Response
                If return1.IsSuccessful = True Then
                    ret = myTimeTracking.GetBookingPositions(ID, WAID, User)
                Else
                    ReDim ret(0)
                    ret(0).IsSuccessful = return1.IsSuccessful
                    ret(0).Message = return1.Message
                    ret(0).MessageID = return1.MessageID
                    ret(0).PersonalNr = ""
                    ret(0).PersonalName = ""
                    ret(0).GeräteID = ""
                End If
                ' Returning inside Try still runs Finally, so mydb is disposed only after the list
                ' has been built.
                Return ret
            Catch ex As Exception
                Dim ret(0) As BookingPosition_Response
                ret(0).IsSuccessful = False
                ret(0).Message = ex.Message
                ret(0).MessageID = -1   'General Exception
                ret(0).PersonalNr = ""
                ret(0).PersonalName = ""
                ret(0).GeräteID = ""
                Return ret
            Finally
                mydb.Dispose()
            End Try
        End Function
    End Class
End Class
