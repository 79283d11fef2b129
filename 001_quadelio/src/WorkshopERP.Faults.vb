Imports Microsoft.Data.SqlClient

Partial Public Class WorkshopERP

    Partial Public Class Faults

        ''' <summary>
        ''' Database wrapper handed in by the caller. Every instance method runs its right check and
        ''' all of its SQL through this object. The shared overloads create one database per call
        ''' and dispose it when they are done.
        ''' </summary>
        Private mydb As General.Database

        ''' <summary>
        ''' Only stores the given database. This instance neither opens nor disposes it, so whoever
        ''' created the database keeps control of its lifetime.
        ''' </summary>
        Public Sub New(ByVal db As General.Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Inserts one MangelKopf row from the arguments, but only after User passes the
        ''' "frmMAErfassen" right check, and reports the new row's identity. It returns code 600 on
        ''' success and passes on the right check's or ExecuteSQL's own response when those fail. A
        ''' SqlException gives -2 and any other exception gives -1. Every value, numbers included,
        ''' is written as a quoted literal. Text arguments have each single quote doubled so the
        ''' text stays inside its literal, e.g. O'Neil becomes 'O''Neil'.
        ''' </summary>
        Public Function CreateFault(KFZNr As Integer, MNr As String, MBez As String, Kilometerstand As Integer, LauflEinheit As Integer, Datum As Date, Zeitvorgabe As Integer, Erledigt As Boolean,
                             ErledigtDatum As Date, PersonalID As Integer, FahrerID As Integer, Priorität As String, User As String) As General.Database.Insert_Response

            Dim myResponse As General.Database.Insert_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)

            Try
                Dim erledigtdatumSQL As String
                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmMAErfassen")
                If (myGeneralResponse.IsSuccessful) Then

                    ' In Visual Basic a time-only date literal means midnight on January 1 of year
                    ' 1, which is the default Date value. An ErledigtDatum that was never set is
                    ' therefore stored as NULL instead of that year-1 date.
                    If (ErledigtDatum = #12:00:00 AM#) Then
                        ' This fragment also carries the comma and the opening quote of the
                        ' following PersonalID value, because the statement below appends
                        ' PersonalID directly after it and adds only the closing quote. With no
                        ' completion date and PersonalID 12 the text reads "..., NULL, '12',
                        ' '...". Both branches must end in ", '" or the statement breaks.
                        erledigtdatumSQL = "NULL, '"
                    Else
                        ' Format "s" writes the sortable yyyy-MM-ddTHH:mm:ss pattern. SQL Server
                        ' reads that pattern the same way whatever the session's language or
                        ' date-format setting is.
                        erledigtdatumSQL = "'" & ErledigtDatum.ToString("s") & "', '"
                    End If

                    ' Erledigt is concatenated as the text True or False. LetzterZugriff_Benutzer
                    ' and LetzterZugriff_Datum record the calling user and the current local time.
                    Dim SQL As String = "INSERT INTO MangelKopf (KFZNr, MNr, MBez, Kilometerstand, LauflEinheit, Datum, Zeitvorgabe, Erledigt, ErledigtDatum, " &
                        "PersonalID, FahrerID, Priorität, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES " &
                        "('" & KFZNr & "', '" & Replace(MNr, "'", "''") & "', '" & Replace(MBez, "'", "''") & "', '" & Kilometerstand & "', '" & LauflEinheit & "', '" & Datum.ToString("s") & "', " &
                        "'" & Zeitvorgabe & "', '" & Erledigt & "', " &
                        erledigtdatumSQL & PersonalID & "', '" & FahrerID & "', '" & Replace(Priorität, "'", "''") & "', '" & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"

                    'and create Fault:
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    'Return the Identity:
                    Dim objReader As OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
                    ' @@IDENTITY is the last identity value generated in the current session, so
                    ' the new ID appears here only if mydb runs this query in the same session as
                    ' the insert. The reader is read regardless of the outcome. Identity is copied
                    ' only when the insert succeeded; otherwise it keeps its default of 0.
                    objReader.Read()
                    If (myGeneralResponse.IsSuccessful = True) Then myResponse.Identity = objReader("ID")
                    objReader.Close()

                    ' Success gets code 600 with a fixed message. On failure the database layer's
                    ' flag, message and code are passed through unchanged.
                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Fault successfully created"
                        myResponse.MessageID = 600
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If
                Else
                    ' The right check failed, so no SQL ran and the check's own response is
                    ' returned as is.
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                ' Only this instance method distinguishes a SqlException (-2) from other
                ' exceptions (-1). Both cases return the exception text as the message.
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            CreateFault = myResponse

        End Function

        ''' <summary>
        ''' Web-service entry point for creating a fault. It builds its own Database from
        ''' ConnectionString and checks User, Password and DeviceID against the "frmMAErfassen"
        ''' web-service permission. It then delegates to the instance CreateFault, which runs the
        ''' ordinary right check again. Exceptions here map to -1 only.
        ''' </summary>
        Public Shared Function CreateFault(ConnectionString As String, KFZNr As Integer, MNr As String, MBez As String, Kilometerstand As Integer, LauflEinheit As Integer, Datum As Date, Zeitvorgabe As Integer, Erledigt As Boolean,
                             ErledigtDatum As Date, PersonalID As Integer, FahrerID As Integer, Priorität As String, User As String, Password As String, DeviceID As String) As General.Database.Insert_Response
            Dim myResponse As General.Database.Insert_Response
            Dim myGeneralResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            ' This Faults instance shares db, so the permission check, the insert and the identity
            ' query all go through one database object.
            Dim myFaults As New WorkshopERP.Faults(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmMAErfassen", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    myResponse = myFaults.CreateFault(KFZNr, MNr, MBez, Kilometerstand, LauflEinheit, Datum, Zeitvorgabe, Erledigt, ErledigtDatum, PersonalID, FahrerID, Priorität, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                ' Finally runs on every path, including after an exception, so the per-call
                ' database is always disposed before the result is returned.
                db.Dispose()
            End Try

            CreateFault = myResponse

        End Function

        ''' <summary>
        ''' Overwrites every column of the MangelKopf row whose ID matches, using the same
        ''' "frmMAErfassen" right and the same quoting rules as CreateFault. It returns 601 on
        ''' success. The outcome comes only from ExecuteSQL's response; the number of affected rows
        ''' is never examined here.
        ''' </summary>
        Public Function UpdateFault(ID As Integer, KFZNr As Integer, MNr As String, MBez As String, Kilometerstand As Integer, LauflEinheit As Integer, Datum As Date,
                             Zeitvorgabe As Integer, Erledigt As Boolean, ErledigtDatum As Date, PersonalID As Integer,
                             FahrerID As Integer, Priorität As String, User As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)

            Try
                Dim erledigtdatumSQL As String
                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmMAErfassen")
                If (myGeneralResponse.IsSuccessful) Then

                    ' Same default-date test as in CreateFault. Here the fragment is just NULL or
                    ' one quoted value, because the SET clause supplies its own separators.
                    If (ErledigtDatum = #12:00:00 AM#) Then
                        erledigtdatumSQL = "NULL"
                    Else
                        erledigtdatumSQL = "'" & ErledigtDatum.ToString("s") & "'"
                    End If

                    ' ID is appended unquoted in the WHERE clause. The last-access columns are
                    ' refreshed with User and the current time on every update.
                    Dim SQL As String = "UPDATE MangelKopf SET KFZNr='" & KFZNr & "', MNr='" & Replace(MNr, "'", "''") & "', MBez='" & Replace(MBez, "'", "''") & "', Kilometerstand='" & Kilometerstand & "', " &
                        "LauflEinheit='" & LauflEinheit & "', Datum='" & Datum.ToString("s") & "', Zeitvorgabe='" & Zeitvorgabe & "', Erledigt='" & Erledigt & "', " &
                        "ErledigtDatum=" & erledigtdatumSQL & ", PersonalID='" & PersonalID & " ', FahrerID='" & FahrerID & "', " &
                        "Priorität='" & Replace(Priorität, "'", "''") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") &
                        "' WHERE ID=" & ID

                    'and update fault:
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Fault successfully updated"
                        myResponse.MessageID = 601
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If

                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            UpdateFault = myResponse

        End Function

        ''' <summary>
        ''' Web-service counterpart of UpdateFault. It uses its own per-call database, checks the
        ''' "frmMAErfassen" web-service permission with Password and DeviceID, delegates to the
        ''' instance method on the same database, and disposes the database in Finally.
        ''' </summary>
        Public Shared Function UpdateFault(ConnectionString As String, ID As Integer, KFZNr As Integer, MNr As String, MBez As String, Kilometerstand As Integer, LauflEinheit As Integer, Datum As Date,
                             Zeitvorgabe As Integer, Erledigt As Boolean, ErledigtDatum As Date, PersonalID As Integer,
                             FahrerID As Integer, Priorität As String, User As String, Password As String, DeviceID As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response

            Dim db As New General.Database(ConnectionString)
            Dim myRegistration As New General.Registration(db)
            Dim myFaults As New WorkshopERP.Faults(db)

            Try
                'Validate Webservice Permission:
                myGeneralResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmMAErfassen", DeviceID)

                If (myGeneralResponse.IsSuccessful) Then
                    myResponse = myFaults.UpdateFault(ID, KFZNr, MNr, MBez, Kilometerstand, LauflEinheit, Datum, Zeitvorgabe, Erledigt, ErledigtDatum, PersonalID, FahrerID, Priorität, User)
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            Finally
                db.Dispose()
            End Try

            UpdateFault = myResponse

        End Function

        ''' <summary>
        ''' Deletes a fault together with its dependent rows. Unlike create and update, this needs
        ''' the "frmMangel" right. It returns 602 on success, -2 for a SqlException and -1
        ''' otherwise.
        ''' </summary>
        Public Function DeleteFault(ID As Integer, User As String) As General.General_Response

            Dim myResponse As General.General_Response
            Dim myGeneralResponse As General.General_Response
            Dim myReg As New General.Registration(mydb)

            Try
                Dim SQL As String
                'Validate Right:
                myGeneralResponse = myReg.ValidateRight(User, "frmMangel")
                If (myGeneralResponse.IsSuccessful) Then

                    'first delete Kopfdokuments and Freifelder:
                    SQL = "DELETE FROM MangelDokumente WHERE MAID=" & Str(ID)
                    ' Rows in MangelDokumente and MangelFreifelder refer to the fault through
                    ' MAID, and they are removed before the MangelKopf row. Each later statement
                    ' runs only if the previous one succeeded, so on a failure the head row stays
                    ' and that step's error is returned. Str(ID) adds a leading space for
                    ' non-negative values, e.g. " 42", which SQL ignores.
                    myGeneralResponse = mydb.ExecuteSQL(SQL)

                    SQL = "DELETE FROM MangelFreifelder WHERE MAID=" & Str(ID)
                    If (myGeneralResponse.IsSuccessful = True) Then myGeneralResponse = mydb.ExecuteSQL(SQL)

                    'now delete Fault itself:
                    SQL = "DELETE FROM MangelKopf WHERE ID=" & Str(ID)

                    'and delete Fault:
                    If (myGeneralResponse.IsSuccessful = True) Then myGeneralResponse = mydb.ExecuteSQL(SQL)

                    ' This response is reached only after all three deletes succeeded; any earlier
                    ' failure falls to the Else branch with the failing step's response.
                    If (myGeneralResponse.IsSuccessful = True) Then
                        myResponse.IsSuccessful = True
                        myResponse.Message = "Fault successfully deleted"
                        myResponse.MessageID = 602
                    Else
                        myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                        myResponse.Message = myGeneralResponse.Message
                        myResponse.MessageID = myGeneralResponse.MessageID
                    End If
                Else
                    myResponse.IsSuccessful = myGeneralResponse.IsSuccessful
                    myResponse.Message = myGeneralResponse.Message
                    myResponse.MessageID = myGeneralResponse.MessageID
                End If

            Catch ex As SqlException
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -2
            Catch ex As Exception
                myResponse.IsSuccessful = False
                myResponse.Message = ex.Message
                myResponse.MessageID = -1
            End Try

            DeleteFault = myResponse

        End Function

    End Class

End Class
