' Wraps create, update, delete and list operations on fault documents (the MangelDokumente table)
' for web-service callers. Each Shared overload opens its own database from a connection string
' and checks the caller's user, password and device against a permission key. It then hands the
' work to the matching instance method, which runs on that same database object, and disposes the
' database in Finally. Instance methods check the user's right again before touching the table and
' report results as response structures with a MessageID. The codes are 601–604 for success, -1
' for a general exception and -2 for a SqlException.
Imports Microsoft.Data.SqlClient
Imports System.Text.Json

Partial Public Class WorkshopERP

    Partial Public Class Faults

        ''' <summary>
        ''' Entry point for callers holding only a connection string and credentials. It returns the
        ''' insert response from the instance overload when permission is granted, otherwise a
        ''' response that copies the validation failure.
        ''' </summary>
        Public Shared Function CreateFaultDocument(ConnectionString As String, MAID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As DateTime, ByVal Base64Stream As String, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim mReg As New General.Registration(mydb)
            Dim mValidate As General.General_Response
            Dim myFaults As New WorkshopERP.Faults(mydb)

            Try
                ' Creation is gated by the "frmMAErfassen" key, the same key used for update and
                ' delete.
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMAErfassen", DeviceID)

                If mValidate.IsSuccessful = True Then
                    ' The Return value is computed before Finally runs, so the instance call
                    ' finishes before mydb is disposed.
                    Return myFaults.CreateFaultDocument(MAID, Bezeichnung, Dateiname, PersonalID, Datum, Base64Stream, User)
                Else
                    ' Assigning to the function name sets the implicit return value, which is what
                    ' the caller receives when no explicit Return runs.
                    CreateFaultDocument.IsSuccessful = mValidate.IsSuccessful
                    CreateFaultDocument.Message = mValidate.Message
                    CreateFaultDocument.MessageID = mValidate.MessageID
                End If
            Catch ex As Exception
                ' Any exception, including one from the delegated call, becomes IsSuccessful False
                ' with MessageID -1 rather than propagating to the caller.
                CreateFaultDocument.IsSuccessful = False
                CreateFaultDocument.Message = ex.Message
                CreateFaultDocument.MessageID = -1
            Finally
                ' Runs on every path, so the database built at the top is released whether
                ' validation succeeded, failed or threw.
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Updates one document row by ID using the instance's database. It rewrites the
        ''' description, person, date and last-access stamp, but leaves the stored file path alone.
        ''' </summary>
        Public Function UpdateFaultDocument(ID As Integer, Bezeichnung As String, PersonalID As Integer, Datum As DateTime, User As String) As General.General_Response
            Dim reg As New General.Registration(mydb)
            Dim result, result1 As General.General_Response
            Dim SQLString As String
            Dim cmd As OleDb.OleDbCommand

            Try
                ' The per-user right check repeats here, so the instance method also refuses when
                ' called directly without the Shared wrapper.
                result1 = reg.ValidateRight(User, "frmMAErfassen")
                If result1.IsSuccessful = True Then
                    ' OleDb binds ? placeholders by position and ignores the parameter names, so
                    ' the Add calls below must stay in exactly this column order, with ID last.
                    SQLString = "UPDATE MangelDokumente SET Bezeichnung=?, PersonalID=?, Datum=?, LetzterZugriff_Benutzer=?, LetzterZugriff_Datum=? WHERE ID=?"
                    cmd = mydb.CreateCommand(SQLString)
                    With cmd.Parameters
                        .Add("@Bezeichnung", OleDb.OleDbType.VarChar).Value = If(Bezeichnung, "")
                        .Add("@PersonalID", OleDb.OleDbType.Integer).Value = PersonalID
                        ' In VB, comparing a DateTime to Nothing tests for DateTime.MinValue, so
                        ' an unset date is stored as NULL instead of year 1.
                        .Add("@Datum", OleDb.OleDbType.Date).Value = If(Datum = Nothing, DBNull.Value, CObj(Datum))
                        .Add("@LetzterZugriff_Benutzer", OleDb.OleDbType.VarChar).Value = If(User, "")
                        ' The last-access timestamp is the local clock at the moment of the call,
                        ' not a value supplied by the caller.
                        .Add("@LetzterZugriff_Datum", OleDb.OleDbType.Date).Value = Now
                        .Add("@ID", OleDb.OleDbType.Integer).Value = ID
                    End With
                    ' The affected row count is not inspected, so an ID that matches no row still
                    ' reports success with 601.
                    cmd.ExecuteNonQuery()
                    result.IsSuccessful = True
                    result.Message = "Fault successfully updated"
                    result.MessageID = 601
                Else
                    result.IsSuccessful = result1.IsSuccessful
                    result.Message = result1.Message
                    result.MessageID = result1.MessageID
                End If
            Catch ex As SqlException
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -2
            Catch ex As Exception
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -1
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Same permission-then-delegate pattern as the create wrapper; the result of the instance
        ''' UpdateFaultDocument is returned unchanged.
        ''' </summary>
        Public Shared Function UpdateFaultDocument(ConnectionString As String, ID As Integer, Bezeichnung As String, PersonalID As Integer, Datum As DateTime, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim mReg As New General.Registration(mydb)
            Dim mValidate As General.General_Response
            Dim myFaults As New WorkshopERP.Faults(mydb)

            Try
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMAErfassen", DeviceID)

                If mValidate.IsSuccessful = True Then
                    Return myFaults.UpdateFaultDocument(ID, Bezeichnung, PersonalID, Datum, User)
                Else
                    UpdateFaultDocument.IsSuccessful = mValidate.IsSuccessful
                    UpdateFaultDocument.Message = mValidate.Message
                    UpdateFaultDocument.MessageID = mValidate.MessageID
                End If
            Catch ex As Exception
                UpdateFaultDocument.IsSuccessful = False
                UpdateFaultDocument.Message = ex.Message
                UpdateFaultDocument.MessageID = -1
            Finally
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes one document row by ID after the user's right is confirmed. It does not touch
        ''' any file the row's path may refer to.
        ''' </summary>
        Public Function DeleteFaultDocument(ID As Integer, User As String) As General.General_Response
            Dim reg As New General.Registration(mydb)
            Dim result, result1 As General.General_Response
            Dim SQLString As String

            Try
                result1 = reg.ValidateRight(User, "frmMAErfassen")
                If result1.IsSuccessful = True Then
                    ' Str renders a non-negative integer with a leading space, for example 42
                    ' becomes " 42", which SQL ignores.
                    SQLString = "DELETE FROM MangelDokumente WHERE ID=" & Str(ID)
                    ' result1 is reused to hold the execution result; on failure its message and
                    ' ID pass straight through to the caller.
                    result1 = mydb.ExecuteSQL(SQLString)
                    If result1.IsSuccessful = True Then
                        result.IsSuccessful = True
                        result.Message = "Fault successfully deleted"
                        result.MessageID = 602
                    Else
                        result.IsSuccessful = result1.IsSuccessful
                        result.Message = result1.Message
                        result.MessageID = result1.MessageID
                    End If
                Else
                    result.IsSuccessful = result1.IsSuccessful
                    result.Message = result1.Message
                    result.MessageID = result1.MessageID
                End If
            Catch ex As SqlException
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -2
            Catch ex As Exception
                result.IsSuccessful = False
                result.Message = ex.Message
                result.MessageID = -1
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Permission-checked wrapper around the instance DeleteFaultDocument, disposing the
        ''' database afterwards.
        ''' </summary>
        Public Shared Function DeleteFaultDocument(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General.General_Response
            Dim mydb As New General.Database(ConnectionString)
            Dim mReg As New General.Registration(mydb)
            Dim mValidate As General.General_Response
            Dim myFaults As New WorkshopERP.Faults(mydb)

            Try
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMAErfassen", DeviceID)

                If mValidate.IsSuccessful = True Then
                    Return myFaults.DeleteFaultDocument(ID, User)
                Else
                    DeleteFaultDocument.IsSuccessful = mValidate.IsSuccessful
                    DeleteFaultDocument.Message = mValidate.Message
                    DeleteFaultDocument.MessageID = mValidate.MessageID
                End If
            Catch ex As Exception
                DeleteFaultDocument.IsSuccessful = False
                DeleteFaultDocument.Message = ex.Message
                DeleteFaultDocument.MessageID = -1
            Finally
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Lists documents either for a whole fault (MAID) or for a single document (ID). It
        ''' returns an array whose element 0 is always a status header, followed by one element per
        ''' row.
        ''' </summary>
        Public Function GetFaultDocuments(ID As Integer, MAID As Integer, NoBase64Stream As Boolean, User As String) As General.Files.Base64File_Response()
            Dim reg As New General.Registration(mydb)
            Dim myFiles As New General.Files
            Dim result1 As General.General_Response
            Dim temp As DataTable
            Dim SQLString As String
            Dim result2() As General.Files.Base64File_Response

            Try
                ' A positive MAID takes precedence; ID is used only when MAID is zero or negative.
                If MAID > 0 Then
                    ' The LEFT OUTER JOIN keeps documents whose PersonalID has no Personal row;
                    ' FahrerName is then DBNull and becomes "" through ToString below.
                    SQLString = "SELECT MangelDokumente.*, Personal.FahrerName FROM MangelDokumente LEFT OUTER JOIN Personal ON MangelDokumente.PersonalID = Personal.ID WHERE MangelDokumente.MAID=" & Str(MAID)
                Else
                    SQLString = "SELECT MangelDokumente.*, Personal.FahrerName FROM MangelDokumente LEFT OUTER JOIN Personal ON MangelDokumente.PersonalID = Personal.ID WHERE MangelDokumente.ID=" & Str(ID)
                End If

                ' Reading uses the "frmMangel" right, not the "frmMAErfassen" right that the write
                ' methods require.
                result1 = reg.ValidateRight(User, "frmMangel")
                If result1.IsSuccessful = True Then
                    temp = mydb.FillDataTable(SQLString)
                    If temp.Rows.Count > 0 Then
                        ' ReDim takes the upper bound, so this yields Count+1 elements: with 3
                        ' rows the array is 0..3, header at 0 and rows at 1..3.
                        ReDim result2(temp.Rows.Count)
                        result2(0).IsSuccessful = True
                        result2(0).Message = "List successful - Rows:" & Str(temp.Rows.Count)
                        result2(0).MessageID = 603
                        result2(0).Bezeichnung = ""
                        result2(0).Pfad = ""
                        result2(0).PersonalName = ""
                        result2(0).Thumbnail = ""
                        result2(0).Base64Stream = ""

                        ' Element i holds table row i-1, and Index records i. For example, the
                        ' first row lands in element 1 with Index 1.
                        For i As Integer = 1 To temp.Rows.Count
                            result2(i).IsSuccessful = True
                            result2(i).Message = "List successful - Row:" & Str(i)
                            result2(i).MessageID = 603
                            result2(i).Index = i
                            result2(i).Identity = temp.Rows(i - 1).Item("ID")
                            result2(i).Bezeichnung = temp.Rows(i - 1).Item("Bezeichnung").ToString
                            result2(i).Pfad = temp.Rows(i - 1).Item("Pfad").ToString
                            ' PersonalID is assigned without a DBNull check, so a NULL there
                            ' throws a cast error that ends in the -1 branch and discards the
                            ' whole list.
                            result2(i).PersonalID = temp.Rows(i - 1).Item("PersonalID")
                            result2(i).PersonalName = temp.Rows(i - 1).Item("FahrerName").ToString
                            ' When Datum is NULL the element keeps the structure's default date.
                            If IsDBNull(temp.Rows(i - 1).Item("Datum")) = False Then
                                result2(i).Datum = temp.Rows(i - 1).Item("Datum")
                            End If
                            ' A thumbnail is produced for every row regardless of NoBase64Stream;
                            ' only the full file content below depends on that flag.
                            result2(i).Thumbnail = myFiles.ThumbnailFromFileToBase64Stream(temp.Rows(i - 1).Item("Pfad").ToString)
                            If NoBase64Stream = False Then
                                result2(i).Base64Stream = myFiles.ReadFromFileToBase64Stream(temp.Rows(i - 1).Item("Pfad").ToString)
                            Else
                                result2(i).Base64Stream = ""
                            End If
                        Next
                    Else
                        ' No matching rows still counts as success, but with MessageID 604 and
                        ' only the header element.
                        ReDim result2(0)
                        result2(0).IsSuccessful = True
                        result2(0).Message = "List successful - No records"
                        result2(0).MessageID = 604
                        result2(0).Bezeichnung = ""
                        result2(0).Pfad = ""
                        result2(0).PersonalName = ""
                        result2(0).Thumbnail = ""
                        result2(0).Base64Stream = ""
                    End If
                Else
                    ReDim result2(0)
                    result2(0).IsSuccessful = result1.IsSuccessful
                    result2(0).Message = result1.Message
                    result2(0).MessageID = result1.MessageID
                    result2(0).Bezeichnung = ""
                    result2(0).Pfad = ""
                    result2(0).PersonalName = ""
                    result2(0).Thumbnail = ""
                    result2(0).Base64Stream = ""
                End If

                Return result2

            Catch ex As SqlException
                ' On any failure the partially filled array is replaced by a single header
                ' carrying the error, so callers never receive some rows together with an error.
                ReDim result2(0)
                result2(0).IsSuccessful = False
                result2(0).Message = ex.Message
                result2(0).MessageID = -2
                result2(0).Bezeichnung = ""
                result2(0).Pfad = ""
                result2(0).PersonalName = ""
                result2(0).Thumbnail = ""
                result2(0).Base64Stream = ""

                Return result2
            Catch ex As Exception
                ReDim result2(0)
                result2(0).IsSuccessful = False
                result2(0).Message = ex.Message
                result2(0).MessageID = -1
                result2(0).Bezeichnung = ""
                result2(0).Pfad = ""
                result2(0).PersonalName = ""
                result2(0).Thumbnail = ""
                result2(0).Base64Stream = ""

                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Web-service entry for the document list. It returns the instance result when the
        ''' "frmMangel" permission passes, otherwise a one-element array describing the rejection.
        ''' </summary>
        Public Shared Function GetFaultDocuments(ConnectionString As String, ID As Integer, MAID As Integer, NoBase64Stream As Boolean, User As String, Password As String, DeviceID As String) As General.Files.Base64File_Response()
            Dim mydb As New General.Database(ConnectionString)
            Dim mReg As New General.Registration(mydb)
            Dim myFaults As New WorkshopERP.Faults(mydb)
            Dim mValidate As General.General_Response
            Dim myList() As General.Files.Base64File_Response

            Try
                mValidate = mReg.ValidateWebservicePermission(User, Password, "frmMangel", DeviceID)

                If mValidate.IsSuccessful = True Then
                    Return myFaults.GetFaultDocuments(ID, MAID, NoBase64Stream, User)
                Else
                    ' The rejection uses the same one-element header shape as the instance method,
                    ' so callers can always read element 0 for the status.
                    ReDim myList(0)
                    myList(0).IsSuccessful = mValidate.IsSuccessful
                    myList(0).Message = mValidate.Message
                    myList(0).MessageID = mValidate.MessageID
                    myList(0).Bezeichnung = ""
                    myList(0).Pfad = ""
                    myList(0).PersonalName = ""
                    myList(0).Thumbnail = ""
                    myList(0).Base64Stream = ""

                    Return myList
                End If
            Catch ex As Exception
                ReDim myList(0)
                myList(0).IsSuccessful = False
                myList(0).Message = ex.Message
                myList(0).MessageID = -1
                myList(0).Bezeichnung = ""
                myList(0).Pfad = ""
                myList(0).PersonalName = ""
                myList(0).Thumbnail = ""
                myList(0).Base64Stream = ""

                Return myList
            Finally
                ' Disposal happens after the instance method has produced its array, so the
                ' database stays open while rows and files are read.
                mydb.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Flat record describing a fault, carrying the same status fields as the other responses
        ''' (IsSuccessful, Message, MessageID, Index) plus vehicle, date, person and completion
        ''' data.
        ''' </summary>
        Public Structure Fault_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim MangelID As Integer
            Dim KFZNr As Integer
            Dim Kennzeichen As String
            Dim Hersteller As String
            Dim Modell As String
            Dim FahrgestellNr As String
            Dim Zulassung As Date
            Dim Fahrzeugart As String
            Dim MNr As String
            Dim MBez As String
            Dim Kilometerstand As Integer
            Dim LauflEinheit As Integer
            Dim Fahrleistung As Integer
            Dim LauflFormat As String
            Dim Datum As Date
            Dim Zeitvorgabe As Integer
            Dim Erledigt As Boolean
            Dim ErledigtDatum As Date
            Dim PersonalID As Integer
            Dim PersonalName As String
            Dim FahrerID As Integer
            Dim FahrerName As String
            Dim Priorität As String
            ''' <summary>
            ''' The free fields are typed by range: 0–19 hold strings, 20–24 dates and 25–29
            ''' booleans.
            ''' </summary>
            Dim Freifeld0 As String
            Dim Freifeld1 As String
            Dim Freifeld2 As String
            Dim Freifeld3 As String
            Dim Freifeld4 As String
            Dim Freifeld5 As String
            Dim Freifeld6 As String
            Dim Freifeld7 As String
            Dim Freifeld8 As String
            Dim Freifeld9 As String
            Dim Freifeld10 As String
            Dim Freifeld11 As String
            Dim Freifeld12 As String
            Dim Freifeld13 As String
            Dim Freifeld14 As String
            Dim Freifeld15 As String
            Dim Freifeld16 As String
            Dim Freifeld17 As String
            Dim Freifeld18 As String
            Dim Freifeld19 As String
            Dim Freifeld20 As Date
            Dim Freifeld21 As Date
            Dim Freifeld22 As Date
            Dim Freifeld23 As Date
            Dim Freifeld24 As Date
            Dim Freifeld25 As Boolean
            Dim Freifeld26 As Boolean
            Dim Freifeld27 As Boolean
            Dim Freifeld28 As Boolean
            Dim Freifeld29 As Boolean
        End Structure

    End Class

End Class
