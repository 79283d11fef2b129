Imports System.Data.OleDb
Imports System.Data.Sql
Imports Microsoft.Data.SqlClient

Imports System.DirectoryServices.AccountManagement

Imports System.IO
Imports System.Configuration
Imports System.Drawing

''' <summary>
''' Provides the database access, file conversion, parameter lookup, login checks and license checks
''' behind a set of service functions, grouped as nested classes of General. The public Shared
''' functions in Parameter and Registration each open their own Database from a connection string.
''' They pass that one instance to the Registration and Parameter objects they create, and dispose
''' it in a Finally block. All of them except ListUserLogins check the caller's credentials before
''' doing any work. Instance methods run on the Database they were given and never open or close it
''' themselves. Outcomes come back as response structures carrying IsSuccessful, Message and
''' MessageID rather than as exceptions: -1 for a general exception, -2 for SqlException, 0 and 100
''' for success, and other codes from 101 up for specific validation results.
''' </summary>
Public Class General

#Region "Datenbank"
    ''' <summary>
    ''' Wraps one OleDbConnection that is opened in the constructor and shared by every query
    ''' method. Callers create one instance per request, and the Shared service functions dispose it
    ''' in their Finally blocks.
    ''' </summary>
    Public Class Database
        Implements IDisposable

        Protected disposed As Boolean = False
        Public Connection As OleDbConnection
        ''' <summary>
        ''' Holds the exact connection text only after a successful Open.
        ''' Registration.ValidateLicenseNr feeds this text into CRC.DBSerNum, so the license codes
        ''' depend on this string character for character.
        ''' </summary>
        Public ConnectionString As String
        ''' <summary>
        ''' Any failure is swallowed, so the constructor does not throw. A rejected connection
        ''' string leaves Connection as Nothing, and a failed Open leaves a closed connection with
        ''' ConnectionString still Nothing. Either way the problem only surfaces when the first
        ''' query runs.
        ''' </summary>
        Sub New(sConnectionString As String)
            Try
                Connection = New OleDbConnection(sConnectionString)
                Connection.Open()
                ConnectionString = sConnectionString
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' The disposed flag makes repeated Dispose calls harmless. The connection is released only
        ''' when disposing is True, that is, when the call comes through the public Dispose.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                    If Connection IsNot Nothing Then
                        Connection.Dispose()
                    End If
                End If
            End If
            ' The flag is set even when disposing is False, so a later Dispose(True) on the same
            ' object releases nothing.
            Me.disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Runs the SQL text as given on the shared connection, with no parameters, so any values
        ''' must already be part of sSQL. Fill leaves an already open connection open, which lets
        ''' the caller keep issuing queries on it afterwards.
        ''' </summary>
        Public Function FillDataTable(sSQL As String) As DataTable
            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(sSQL, Connection)
            Dim dt As DataTable = New DataTable
            Try
                adapter.Fill(dt)
            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace, so the caller sees the
                ' provider's exception unchanged.
                Throw
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Binds Values in order to the ? placeholders in sSQL. OLE DB parameters are positional,
        ''' so the count and order of Values must match the ? marks exactly; for example,
        ''' "Anmeldename=? AND Formular=?" takes (user, function) in that order.
        ''' </summary>
        Friend Function FillDataTable(sSQL As String, ParamArray Values() As Object) As DataTable
            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(CreateParameterCommand(sSQL, Values))
            Dim dt As DataTable = New DataTable
            Try
                adapter.Fill(dt)
            Catch ex As Exception
                Throw
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Returns an open reader on the shared connection, or Nothing if the command fails. The
        ''' exception is discarded, so callers cannot tell why it failed. Callers that go straight
        ''' to HasRows get a NullReferenceException in that case, which their own Catch blocks turn
        ''' into a failure result.
        ''' </summary>
        Public Function FillSqlDataReader(sSQL As String) As OleDbDataReader
            Dim cmd As OleDbCommand = New OleDbCommand
            Try
                cmd.CommandText = sSQL
                cmd.Connection = Connection
                Return cmd.ExecuteReader()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Structure Insert_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Identity As Long
        End Structure

        ''' <summary>
        ''' Reports the result through General_Response instead of throwing: MessageID 0 with the
        ''' message "Successfull" when the command runs, -2 for a SqlException and -1 for any other
        ''' exception. In both failure cases the exception message is passed through unchanged. The
        ''' number of affected rows is not returned, so an UPDATE that matches no row still counts
        ''' as successful.
        ''' </summary>
        Public Function ExecuteSQL(sSQL As String) As General_Response
            Dim returnValue As General_Response
            Dim cmd As New OleDbCommand(sSQL, Connection)
            Try
                cmd.ExecuteNonQuery()
                returnValue.IsSuccessful = True
                returnValue.MessageID = 0
                returnValue.Message = "Successfull"
            Catch ex As SqlException
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -2
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Same result mapping as the plain ExecuteSQL, but the values are bound to the ?
        ''' placeholders in order through CreateParameterCommand. UpdateUserFields and
        ''' ActivateMobileDevice write through this overload.
        ''' </summary>
        Friend Function ExecuteSQL(sSQL As String, ParamArray Values() As Object) As General_Response
            Dim returnValue As General_Response
            Dim cmd As OleDbCommand = CreateParameterCommand(sSQL, Values)
            Try
                cmd.ExecuteNonQuery()
                returnValue.IsSuccessful = True
                returnValue.MessageID = 0
                returnValue.Message = "Successfull"
            Catch ex As SqlException
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -2
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' The command is bound to the shared connection without a transaction, so each statement
        ''' commits on its own.
        ''' </summary>
        Public Function CreateCommand(sql As String) As OleDbCommand
            Return New OleDbCommand(sql, Connection)
        End Function

        ''' <summary>
        ''' Adds one positional parameter per value. The name "?" is a placeholder only, because OLE
        ''' DB matches parameters by position. A Nothing value is sent as an empty string rather
        ''' than DBNull, so ExecuteSQL(sql, "a", Nothing) binds "a" and "". AddWithValue takes the
        ''' parameter type from each value's runtime type.
        ''' </summary>
        Private Function CreateParameterCommand(sSQL As String, Values() As Object) As OleDbCommand
            Dim cmd As OleDbCommand = CreateCommand(sSQL)
            For Each value As Object In Values
                cmd.Parameters.AddWithValue("?", If(value, ""))
            Next
            Return cmd
        End Function
    End Class
#End Region

#Region "Datei"
    ''' <summary>
    ''' Stateless helpers that move file contents between disk and Base64 or plain strings. Failures
    ''' come back as a response with MessageID -1 or as an empty string, never as an exception.
    ''' </summary>
    Public Class Files
        ''' <summary>
        ''' Describes one stored file together with its metadata, a Base64 Thumbnail and the full
        ''' Base64Stream, in the same string forms that the read helpers below produce.
        ''' </summary>
        Public Structure Base64File_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim Identity As Integer
            Dim Bezeichnung As String
            Dim Pfad As String
            Dim PersonalID As Integer
            Dim PersonalName As String
            Dim Datum As Date
            Dim Thumbnail As String
            Dim Base64Stream As String
        End Structure

        ''' <summary>
        ''' Writes the decoded bytes to PathAndFileName, creating the file or replacing an existing
        ''' one.
        ''' </summary>
        Public Function WriteBase64StreamToFile(Base64Stream As String, PathAndFileName As String) As General_Response
            Dim returnValue As General_Response
            Try
                'Write Base64 Stream to File
                Dim fileBytes As Byte() = Convert.FromBase64String(Base64Stream)
                ' The Base64 text is decoded before this line, so malformed input fails with a
                ' FormatException and leaves any existing file untouched. FileMode.Create
                ' truncates an existing file to zero length before writing.
                Dim newFile As System.IO.FileStream = New System.IO.FileStream(PathAndFileName, System.IO.FileMode.Create)
                Dim newFileWriter As New BinaryWriter(newFile)
                newFileWriter.Write(fileBytes)
                ' Closing the BinaryWriter also closes the FileStream under it, which flushes the
                ' bytes to disk.
                newFileWriter.Close()
                returnValue.IsSuccessful = True
                returnValue.Message = "Successful"
                returnValue.MessageID = 0
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Overwrites the file with the text. The StreamWriter defaults to UTF-8 without a byte
        ''' order mark, and WriteLine adds a line terminator, so the file holds the text plus one
        ''' newline.
        ''' </summary>
        Public Function WriteStringStreamToFile(StringStream As String, PathAndFileName As String) As General_Response
            Dim returnValue As New General_Response
            Try
                'Write StringStream to File
                Using writer As New StreamWriter(PathAndFileName, False)
                    writer.WriteLine(StringStream)
                End Using
                returnValue.IsSuccessful = True
                returnValue.Message = "Successful"
                returnValue.MessageID = 0
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the whole file as Base64. Any failure, such as a missing file or denied access,
        ''' also returns an empty string, so an empty result cannot tell an error apart from an
        ''' empty file.
        ''' </summary>
        Public Function ReadFromFileToBase64Stream(PathAndFileName As String) As String
            Try
                'Read Bytes from File to Base64Stream
                Dim fsSource As New FileStream(PathAndFileName, _
              FileMode.Open, FileAccess.Read)
                ' The array's upper bound is Length - 1. For a 3-byte file that is bytes(0 To 2);
                ' an empty file gives bytes(-1), an empty array, which encodes to "".
                Dim bytes(fsSource.Length - 1) As Byte
                fsSource.Read(bytes, 0, fsSource.Length)
                fsSource.Close()
                Return Convert.ToBase64String(bytes)
            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' The file is read into memory first and the Bitmap is built from that copy, so GDI+ keeps
        ''' no lock on the file. The thumbnail is always 120 pixels high, its width scales by the
        ''' aspect ratio, and it is returned as Base64 JPEG. Unreadable or non-image files return
        ''' "".
        ''' </summary>
        Public Function ThumbnailFromFileToBase64Stream(PathAndFileName As String) As String
            Try
                Using bmp As New Bitmap(New MemoryStream(File.ReadAllBytes(PathAndFileName)))
                    ' Single division keeps the fraction. A 640x480 image gives a ratio of 1.3333,
                    ' so the thumbnail is 160x120; a 600x800 portrait gives 0.75, so it is 90x120.
                    Dim ImgRatio As Single = bmp.Width / bmp.Height
                    ' GetThumbnailImage needs the abort callback and callback data only for its
                    ' legacy form, so Nothing and IntPtr.Zero are passed. The Single width is
                    ' converted implicitly to an Integer pixel count.
                    Using thumbImage As Image = bmp.GetThumbnailImage(120 * ImgRatio, 120, Nothing, IntPtr.Zero), mstream As New System.IO.MemoryStream()
                        thumbImage.Save(mstream, Imaging.ImageFormat.Jpeg)
                        Return Convert.ToBase64String(mstream.ToArray())
                    End Using
                End Using
            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Result shape for a batch of files that adds AnzahlDateien to the usual status fields
        ''' plus Index and Identity.
        ''' </summary>
        Public Structure DTCODownload_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim Identity As Integer
            Dim AnzahlDateien As Integer
        End Structure

    End Class
#End Region

#Region "Parameter"
    ''' <summary>
    ''' Reads configuration rows from the Parameter table and maintains the thirty free fields
    ''' (Freifeld0-Freifeld29) of a record. Instance methods use the Database handed in; the Shared
    ''' overloads create that Database, authorise the caller, delegate to the instance method and
    ''' dispose the Database.
    ''' </summary>
    Public Class Parameter
        Private mydb As General.Database
        Public Sub New(db As General.Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' One Parameter row as strings. On every failure path Modul1-Modul10 and Text are set to
        ''' "" rather than Nothing, so callers can use them without null checks.
        ''' </summary>
        Public Structure Parameter_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Modul1 As String
            Dim Modul2 As String
            Dim Modul3 As String
            Dim Modul4 As String
            Dim Modul5 As String
            Dim Modul6 As String
            Dim Modul7 As String
            Dim Modul8 As String
            Dim Modul9 As String
            Dim Modul10 As String
            Dim Text As String
        End Structure

        ''' <summary>
        ''' Returns the first active row for Nummer. A query failure turns into a
        ''' NullReferenceException on the Nothing reader, which the Catch reports as MessageID -1. A
        ''' missing row, or a request for number 1, gives MessageID 112.
        ''' </summary>
        Public Function GetParameter(Nummer As Integer) As Parameter_Response
            Dim returnValue As New Parameter_Response
            Try
                ' Str puts a leading space before non-negative numbers, so Nummer 5 yields
                ' "ParameterNr= 5", which is still valid SQL.
                Dim dr As OleDbDataReader = mydb.FillSqlDataReader("SELECT * FROM Parameter WHERE ParameterNr=" & Str(Nummer) & " AND Aktiviert='True'")
                ' Parameter 1 holds the passwords of the fixed logins, which ValidateLogin reads
                ' itself; it is never handed out.
                If dr.HasRows AndAlso Nummer <> 1 Then
                    dr.Read()
                    ' Re-checks the flag on the row that was read. A row that fails this check is
                    ' reported exactly like a missing row, with MessageID 112.
                    If dr("Aktiviert") = True Then
                        returnValue.IsSuccessful = True
                        returnValue.Message = "Successful"
                        returnValue.MessageID = 0
                        returnValue.Modul1 = dr("Modul1").ToString
                        returnValue.Modul2 = dr("Modul2").ToString
                        returnValue.Modul3 = dr("Modul3").ToString
                        returnValue.Modul4 = dr("Modul4").ToString
                        returnValue.Modul5 = dr("Modul5").ToString
                        returnValue.Modul6 = dr("Modul6").ToString
                        returnValue.Modul7 = dr("Modul7").ToString
                        returnValue.Modul8 = dr("Modul8").ToString
                        returnValue.Modul9 = dr("Modul9").ToString
                        returnValue.Modul10 = dr("Modul10").ToString
                        returnValue.Text = dr("Text").ToString
                    Else
                        returnValue.IsSuccessful = False
                        ' Str again adds a space, so the message reads "No Data for parameter: 5".
                        returnValue.Message = "No Data for parameter:" & Str(Nummer)
                        returnValue.MessageID = 112
                        returnValue.Modul1 = ""
                        returnValue.Modul2 = ""
                        returnValue.Modul3 = ""
                        returnValue.Modul4 = ""
                        returnValue.Modul5 = ""
                        returnValue.Modul6 = ""
                        returnValue.Modul7 = ""
                        returnValue.Modul8 = ""
                        returnValue.Modul9 = ""
                        returnValue.Modul10 = ""
                        returnValue.Text = ""
                    End If
                Else
                    returnValue.IsSuccessful = False
                    returnValue.Message = "No Data for parameter:" & Str(Nummer)
                    returnValue.MessageID = 112
                    returnValue.Modul1 = ""
                    returnValue.Modul2 = ""
                    returnValue.Modul3 = ""
                    returnValue.Modul4 = ""
                    returnValue.Modul5 = ""
                    returnValue.Modul6 = ""
                    returnValue.Modul7 = ""
                    returnValue.Modul8 = ""
                    returnValue.Modul9 = ""
                    returnValue.Modul10 = ""
                    returnValue.Text = ""
                End If
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
                returnValue.Modul1 = ""
                returnValue.Modul2 = ""
                returnValue.Modul3 = ""
                returnValue.Modul4 = ""
                returnValue.Modul5 = ""
                returnValue.Modul6 = ""
                returnValue.Modul7 = ""
                returnValue.Modul8 = ""
                returnValue.Modul9 = ""
                returnValue.Modul10 = ""
                returnValue.Text = ""
            End Try

            Return returnValue
        End Function
        ''' <summary>
        ''' Every call is authorised against the function name "frmParameter", whichever Nummer is
        ''' asked for. The Database is created outside the Try, which works because its constructor
        ''' never throws. If the open failed, the first query in ValidateLicenseNr returns Nothing
        ''' and the call ends with "License data could not be read." and MessageID -1, unless debug
        ''' mode skips the license check.
        ''' </summary>
        Public Shared Function GetParameter(ConnectionString As String, _
                             Nummer As Integer, _
                             User As String, Password As String, DeviceID As String) As Parameter_Response
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim myRegistration As General.Registration = New General.Registration(myDB)
            Dim myResponse As General_Response
            Dim myParameter As General.Parameter = New General.Parameter(myDB)
            Dim returnValue As Parameter_Response
            Try
                myResponse = myRegistration.ValidateWebservicePermission(User, Password, "frmParameter", DeviceID)
                If myResponse.IsSuccessful Then
                    'Methode
                    returnValue = myParameter.GetParameter(Nummer)
                Else
                    returnValue.IsSuccessful = myResponse.IsSuccessful
                    returnValue.Message = myResponse.Message
                    returnValue.MessageID = myResponse.MessageID
                    returnValue.Modul1 = ""
                    returnValue.Modul2 = ""
                    returnValue.Modul3 = ""
                    returnValue.Modul4 = ""
                    returnValue.Modul5 = ""
                    returnValue.Modul6 = ""
                    returnValue.Modul7 = ""
                    returnValue.Modul8 = ""
                    returnValue.Modul9 = ""
                    returnValue.Modul10 = ""
                    returnValue.Text = ""
                End If
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
                returnValue.Modul1 = ""
                returnValue.Modul2 = ""
                returnValue.Modul3 = ""
                returnValue.Modul4 = ""
                returnValue.Modul5 = ""
                returnValue.Modul6 = ""
                returnValue.Modul7 = ""
                returnValue.Modul8 = ""
                returnValue.Modul9 = ""
                returnValue.Modul10 = ""
                returnValue.Text = ""
            Finally
                myDB.Dispose()
            End Try

            Return returnValue
        End Function



        ''' <summary>
        ''' One entry per free field. Element 0 carries the overall status, and elements 1-30
        ''' describe Freifeld0-Freifeld29 with label (Bezeichnung), group heading (Überschrift),
        ''' column name and data type.
        ''' </summary>
        Public Structure UserFields_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim Überschrift As String
            Dim Bezeichnung As String
            Dim Feldname As String
            Dim Datentyp As String
        End Structure

        ''' <summary>
        ''' Builds the free-field layout from three Parameter rows. Nummer1 gives ten Text(50)
        ''' fields, Nummer2 gives ten Text fields, and Nummer3 gives five Datum fields from
        ''' Modul1-Modul5 followed by five Ja/Nein fields from Modul6-Modul10. The only right check
        ''' is ValidateRight, which denies access only when a Berechtigungen row marks the function
        ''' as gesperrt.
        ''' </summary>
        Private Function ListUserFields(sFunction As String, Nummer1 As Integer, Nummer2 As Integer, Nummer3 As Integer, sUser As String) As UserFields_Response()
            Dim myRegistration As General.Registration = New General.Registration(mydb)
            Dim myResponse As General_Response
            ' The upper bound is 30, so there are 31 elements: index 0 for the summary and 1-30
            ' for the fields.
            Dim returnValue(30) As UserFields_Response
            Try
                myResponse = myRegistration.ValidateRight(sUser, sFunction)
                If myResponse.IsSuccessful Then
                    ' With & an Integer is converted without the leading space that Str adds, so
                    ' Nummer1 12 yields "ParameterNr=12".
                    Dim dr As OleDbDataReader = mydb.FillSqlDataReader("SELECT * FROM Parameter WHERE ParameterNr=" & Nummer1 & " AND Aktiviert='True'")
                    Dim i As Integer
                    If dr.HasRows Then
                        dr.Read()
                        'Überschrift 1
                        For i = 1 To 10
                            ' "Modul" & Trim(Str(i)) removes Str's leading space, so i = 3 reads
                            ' column Modul3. An empty column still produces a full entry with
                            ' Feldname and Datentyp, but marks it as unused with MessageID 111.
                            If dr("Modul" & Trim(Str(i))).ToString <> "" Then
                                returnValue(i).IsSuccessful = True
                                returnValue(i).Message = "List successful - Row:" & Str(i)
                                returnValue(i).MessageID = 109
                            Else
                                returnValue(i).IsSuccessful = False
                                returnValue(i).Message = "No Data - Row:" & Str(i)
                                returnValue(i).MessageID = 111
                            End If
                            returnValue(i).Index = i
                            returnValue(i).Überschrift = dr("Text").ToString
                            returnValue(i).Bezeichnung = dr("Modul" & Trim(Str(i))).ToString
                            ' Field names are zero-based while array slots are one-based, so
                            ' element 1 maps to Freifeld0 and element 10 to Freifeld9. This
                            ' matches the Freifeld0-Freifeld29 parameters of UpdateUserFields.
                            returnValue(i).Feldname = "Freifeld" & Trim(Str(i - 1))
                            returnValue(i).Datentyp = "Text(50)"
                        Next
                    Else
                        ' With no active row, the slots still get their fixed Feldname and
                        ' Datentyp so the layout stays complete. Index is not assigned on this
                        ' path and keeps its default of 0.
                        For i = 1 To 10
                            returnValue(i).IsSuccessful = False
                            returnValue(i).Message = "No Data for parameter:" & Str(Nummer1)
                            returnValue(i).MessageID = 112
                            returnValue(i).Überschrift = ""
                            returnValue(i).Bezeichnung = ""
                            returnValue(i).Feldname = "Freifeld" & Trim(Str(i - 1))
                            returnValue(i).Datentyp = "Text(50)"
                        Next
                    End If
                    ' Each reader is closed before the next FillSqlDataReader call, so only one
                    ' reader is open on the shared connection at any time.
                    dr.Close()
                    'Überschrift 2
                    dr = mydb.FillSqlDataReader("SELECT * FROM Parameter WHERE ParameterNr=" & Nummer2 & " AND Aktiviert='True'")
                    If dr.HasRows Then
                        dr.Read()
                        For i = 1 To 10
                            If dr("Modul" & Trim(Str(i))).ToString <> "" Then
                                returnValue(10 + i).IsSuccessful = True
                                returnValue(10 + i).Message = "List successful - Row:" & Str(10 + i)
                                returnValue(10 + i).MessageID = 109
                            Else
                                returnValue(10 + i).IsSuccessful = False
                                returnValue(10 + i).Message = "No Data - Row:" & Str(10 + i)
                                returnValue(10 + i).MessageID = 111
                            End If
                            returnValue(10 + i).Index = 10 + i
                            returnValue(10 + i).Überschrift = dr("Text").ToString
                            returnValue(10 + i).Bezeichnung = dr("Modul" & Trim(Str(i))).ToString
                            ' The offset 9 + i continues the numbering: i = 1 gives Freifeld10 and
                            ' i = 10 gives Freifeld19, in array slots 11-20.
                            returnValue(10 + i).Feldname = "Freifeld" & Trim(Str(9 + i))
                            returnValue(10 + i).Datentyp = "Text"
                        Next
                    Else
                        For i = 1 To 10
                            returnValue(10 + i).IsSuccessful = False
                            returnValue(10 + i).Message = "No Data for parameter:" & Str(Nummer2)
                            returnValue(10 + i).MessageID = 112
                            returnValue(10 + i).Überschrift = ""
                            returnValue(10 + i).Bezeichnung = ""
                            returnValue(10 + i).Feldname = "Freifeld" & Trim(Str(9 + i))
                            returnValue(10 + i).Datentyp = "Text"
                        Next
                    End If
                    dr.Close()
                    'Überschrift 3
                    dr = mydb.FillSqlDataReader("SELECT * FROM Parameter WHERE ParameterNr=" & Nummer3 & " AND Aktiviert='True'")
                    If dr.HasRows Then
                        dr.Read()
                        ' The third row is split by column: Modul1-Modul5 become date fields
                        ' Freifeld20-Freifeld24 (19 + i for i = 1 to 5), in array slots 21-25.
                        For i = 1 To 5
                            If dr("Modul" & Trim(Str(i))).ToString <> "" Then
                                returnValue(20 + i).IsSuccessful = True
                                returnValue(20 + i).Message = "List successful - Row:" & Str(20 + i)
                                returnValue(20 + i).MessageID = 109
                            Else
                                returnValue(20 + i).IsSuccessful = False
                                returnValue(20 + i).Message = "No Data - Row:" & Str(20 + i)
                                returnValue(20 + i).MessageID = 111
                            End If
                            returnValue(20 + i).Index = 20 + i
                            returnValue(20 + i).Überschrift = dr("Text").ToString
                            returnValue(20 + i).Bezeichnung = dr("Modul" & Trim(Str(i))).ToString
                            returnValue(20 + i).Feldname = "Freifeld" & Trim(Str(19 + i))
                            returnValue(20 + i).Datentyp = "Datum"
                        Next
                        ' Modul6-Modul10 of the same row become yes/no fields
                        ' Freifeld25-Freifeld29, in array slots 26-30.
                        For i = 6 To 10
                            If dr("Modul" & Trim(Str(i))).ToString <> "" Then
                                returnValue(20 + i).IsSuccessful = True
                                returnValue(20 + i).Message = "List successful - Row:" & Str(20 + i)
                                returnValue(20 + i).MessageID = 109
                            Else
                                returnValue(20 + i).IsSuccessful = False
                                returnValue(20 + i).Message = "No Data - Row:" & Str(20 + i)
                                returnValue(20 + i).MessageID = 111
                            End If
                            returnValue(20 + i).Index = 20 + i
                            returnValue(20 + i).Überschrift = dr("Text").ToString
                            returnValue(20 + i).Bezeichnung = dr("Modul" & Trim(Str(i))).ToString
                            returnValue(20 + i).Feldname = "Freifeld" & Trim(Str(19 + i))
                            returnValue(20 + i).Datentyp = "Ja/Nein"
                        Next
                    Else
                        For i = 1 To 5
                            returnValue(20 + i).IsSuccessful = False
                            returnValue(20 + i).Message = "No Data for parameter:" & Str(Nummer3)
                            returnValue(20 + i).MessageID = 112
                            returnValue(20 + i).Überschrift = ""
                            returnValue(20 + i).Bezeichnung = ""
                            returnValue(20 + i).Feldname = "Freifeld" & Trim(Str(19 + i))
                            returnValue(20 + i).Datentyp = "Datum"
                        Next
                        For i = 6 To 10
                            returnValue(20 + i).IsSuccessful = False
                            returnValue(20 + i).Message = "No Data for parameter:" & Str(Nummer3)
                            returnValue(20 + i).MessageID = 112
                            returnValue(20 + i).Überschrift = ""
                            returnValue(20 + i).Bezeichnung = ""
                            returnValue(20 + i).Feldname = "Freifeld" & Trim(Str(19 + i))
                            returnValue(20 + i).Datentyp = "Ja/Nein"
                        Next
                    End If
                    dr.Close()
                    ' The summary reports 30 rows and success even when individual slots carry 111
                    ' or 112, so callers must check each entry's own IsSuccessful.
                    returnValue(0).IsSuccessful = True
                    returnValue(0).Message = "List successful - Rows: 30"
                    returnValue(0).MessageID = 109
                    returnValue(0).Überschrift = ""
                    returnValue(0).Bezeichnung = ""
                    returnValue(0).Feldname = ""
                    returnValue(0).Datentyp = ""
                Else
                    returnValue(0).IsSuccessful = myResponse.IsSuccessful
                    returnValue(0).Message = myResponse.Message
                    ' On this path the MessageID is negated, so a denied right with 106 comes back
                    ' as -106.
                    returnValue(0).MessageID = -myResponse.MessageID
                    returnValue(0).Überschrift = ""
                    returnValue(0).Bezeichnung = ""
                    returnValue(0).Feldname = ""
                    returnValue(0).Datentyp = ""
                End If
            Catch ex As SqlException
                returnValue(0).IsSuccessful = False
                returnValue(0).Message = ex.Message
                returnValue(0).MessageID = -2
                returnValue(0).Überschrift = ""
                returnValue(0).Bezeichnung = ""
                returnValue(0).Feldname = ""
                returnValue(0).Datentyp = ""
            Catch ex As Exception
                returnValue(0).IsSuccessful = False
                returnValue(0).Message = ex.Message
                returnValue(0).MessageID = -1
                returnValue(0).Überschrift = ""
                returnValue(0).Bezeichnung = ""
                returnValue(0).Feldname = ""
                returnValue(0).Datentyp = ""
            End Try

            Return returnValue
        End Function
        ''' <summary>
        ''' sFunction is used both for the web-service permission check and for the inner right
        ''' check. On success the result is the 31-element array; on any failure it is a
        ''' single-element array, so callers must check element 0 before indexing further.
        ''' </summary>
        Public Shared Function ListUserFields(ConnectionString As String, _
                                sFunction As String, Nummer1 As Integer, Nummer2 As Integer, Nummer3 As Integer, _
                                User As String, Password As String, DeviceID As String) As UserFields_Response()
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim myRegistration As General.Registration = New General.Registration(myDB)
            Dim myResponse As General_Response
            Dim myParameter As General.Parameter = New General.Parameter(myDB)
            Dim returnValue(0) As UserFields_Response
            Try
                myResponse = myRegistration.ValidateWebservicePermission(User, Password, sFunction, DeviceID)
                If myResponse.IsSuccessful Then
                    'Methode
                    returnValue = myParameter.ListUserFields(sFunction, Nummer1, Nummer2, Nummer3, User)
                Else
                    ' ReDim without Preserve replaces the array with one fresh element holding
                    ' only the failure status.
                    ReDim returnValue(0)
                    returnValue(0).IsSuccessful = myResponse.IsSuccessful
                    returnValue(0).Message = myResponse.Message
                    returnValue(0).MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                ReDim returnValue(0)
                returnValue(0).IsSuccessful = False
                returnValue(0).Message = ex.Message
                returnValue(0).MessageID = -1
            Finally
                myDB.Dispose()
            End Try
            Return returnValue
        End Function


        ''' <summary>
        ''' Inserts or updates the thirty free fields of the record whose IDColumn equals ID in
        ''' table Datatable, stamping the user and the current time. Text fields 0-19 and the user
        ''' name go in as positional parameters. Date and Boolean fields are written into the SQL
        ''' text as literals.
        ''' </summary>
        Private Function UpdateUserFields(sFunction As String, Datatable As String, IDColumn As String, ID As Integer, _
                                          Freifeld0 As String, Freifeld1 As String, Freifeld2 As String, Freifeld3 As String, _
                                          Freifeld4 As String, Freifeld5 As String, Freifeld6 As String, Freifeld7 As String, _
                                          Freifeld8 As String, Freifeld9 As String, Freifeld10 As String, Freifeld11 As String, _
                                          Freifeld12 As String, Freifeld13 As String, Freifeld14 As String, Freifeld15 As String, _
                                          Freifeld16 As String, Freifeld17 As String, Freifeld18 As String, Freifeld19 As String,
                                          Freifeld20 As Date, Freifeld21 As Date, Freifeld22 As Date, Freifeld23 As Date, Freifeld24 As Date,
                                          Freifeld25 As Boolean, Freifeld26 As Boolean, Freifeld27 As Boolean, Freifeld28 As Boolean, Freifeld29 As Boolean,
                                          sUser As String) As General_Response
            Dim myRegistration As General.Registration = New General.Registration(mydb)
            Dim myResponse As General_Response
            Dim returnValue As General_Response
            Try
                myResponse = myRegistration.ValidateRight(sUser, sFunction)
                If myResponse.IsSuccessful Then
                    Dim SQLString As String
                    Dim SQLFreifeld20 As String
                    Dim SQLFreifeld21 As String
                    Dim SQLFreifeld22 As String
                    Dim SQLFreifeld23 As String
                    Dim SQLFreifeld24 As String
                    ' Comparing a Date to Nothing tests for Date.MinValue, so a caller sends the
                    ' default date to store NULL. Any other date becomes a quoted literal in the
                    ' sortable "s" format, yyyy-MM-ddTHH:mm:ss.
                    If Freifeld20 = Nothing Then
                        SQLFreifeld20 = "NULL"
                    Else
                        SQLFreifeld20 = "'" & Freifeld20.ToString("s") & "'"
                    End If
                    If Freifeld21 = Nothing Then
                        SQLFreifeld21 = "NULL"
                    Else
                        SQLFreifeld21 = "'" & Freifeld21.ToString("s") & "'"
                    End If
                    If Freifeld22 = Nothing Then
                        SQLFreifeld22 = "NULL"
                    Else
                        SQLFreifeld22 = "'" & Freifeld22.ToString("s") & "'"
                    End If
                    If Freifeld23 = Nothing Then
                        SQLFreifeld23 = "NULL"
                    Else
                        SQLFreifeld23 = "'" & Freifeld23.ToString("s") & "'"
                    End If
                    If Freifeld24 = Nothing Then
                        SQLFreifeld24 = "NULL"
                    Else
                        SQLFreifeld24 = "'" & Freifeld24.ToString("s") & "'"
                    End If
                    ' Table and column names cannot be bound as parameters, so both are
                    ' bracket-quoted before they are put into the SQL text.
                    Datatable = QuoteIdentifier(Datatable)
                    IDColumn = QuoteIdentifier(IDColumn)
                    ' Decides between UPDATE and INSERT by whether any row with this key exists.
                    ' ID is an Integer, so it goes into the text as plain digits, for example
                    ' "[KundenID]=42".
                    If mydb.FillDataTable("SELECT * FROM " & Datatable & " WHERE " & IDColumn & "=" & ID).Rows.Count > 0 Then
                        ' Booleans concatenated into a string become True or False, so Freifeld25
                        ' = True is written as Freifeld25='True'. LetzterZugriff_Datum takes the
                        ' server's local Now in "s" format.
                        SQLString = "UPDATE " & Datatable & " SET " & _
                                    "Freifeld0=?, " & _
                                    "Freifeld1=?, " & _
                                    "Freifeld2=?, " & _
                                    "Freifeld3=?, " & _
                                    "Freifeld4=?, " & _
                                    "Freifeld5=?, " & _
                                    "Freifeld6=?, " & _
                                    "Freifeld7=?, " & _
                                    "Freifeld8=?, " & _
                                    "Freifeld9=?, " & _
                                    "Freifeld10=?, " & _
                                    "Freifeld11=?, " & _
                                    "Freifeld12=?, " & _
                                    "Freifeld13=?, " & _
                                    "Freifeld14=?, " & _
                                    "Freifeld15=?, " & _
                                    "Freifeld16=?, " & _
                                    "Freifeld17=?, " & _
                                    "Freifeld18=?, " & _
                                    "Freifeld19=?, " & _
                                    "Freifeld20=" & SQLFreifeld20 & ", " & _
                                    "Freifeld21=" & SQLFreifeld21 & ", " & _
                                    "Freifeld22=" & SQLFreifeld22 & ", " & _
                                    "Freifeld23=" & SQLFreifeld23 & ", " & _
                                    "Freifeld24=" & SQLFreifeld24 & ", " & _
                                    "Freifeld25='" & Freifeld25 & "', " & _
                                    "Freifeld26='" & Freifeld26 & "', " & _
                                    "Freifeld27='" & Freifeld27 & "', " & _
                                    "Freifeld28='" & Freifeld28 & "', " & _
                                    "Freifeld29='" & Freifeld29 & "', " & _
                                    "LetzterZugriff_Benutzer=?, " & _
                                    "LetzterZugriff_Datum='" & Now().ToString("s") & "' " & _
                                    "WHERE " & IDColumn & "=" & ID
                    Else
                        ' The key value goes in as a quoted literal, so ID 42 is written as '42'.
                        ' The column order here must stay in step with the VALUES list below.
                        SQLString = "INSERT INTO " & Datatable & " (" & _
                                    IDColumn & ", " & _
                                    "Freifeld0, " & _
                                    "Freifeld1, " & _
                                    "Freifeld2, " & _
                                    "Freifeld3, " & _
                                    "Freifeld4, " & _
                                    "Freifeld5, " & _
                                    "Freifeld6, " & _
                                    "Freifeld7, " & _
                                    "Freifeld8, " & _
                                    "Freifeld9, " & _
                                    "Freifeld10, " & _
                                    "Freifeld11, " & _
                                    "Freifeld12, " & _
                                    "Freifeld13, " & _
                                    "Freifeld14, " & _
                                    "Freifeld15, " & _
                                    "Freifeld16, " & _
                                    "Freifeld17, " & _
                                    "Freifeld18, " & _
                                    "Freifeld19, " & _
                                    "Freifeld20, " & _
                                    "Freifeld21, " & _
                                    "Freifeld22, " & _
                                    "Freifeld23, " & _
                                    "Freifeld24, " & _
                                    "Freifeld25, " & _
                                    "Freifeld26, " & _
                                    "Freifeld27, " & _
                                    "Freifeld28, " & _
                                    "Freifeld29, " & _
                                    "LetzterZugriff_Benutzer, " & _
                                    "LetzterZugriff_Datum" & _
                                    ") " & _
                                    "VALUES (" & _
                                    "'" & ID & "', " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "?, " & _
                                    "" & SQLFreifeld20 & ", " & _
                                    "" & SQLFreifeld21 & ", " & _
                                    "" & SQLFreifeld22 & ", " & _
                                    "" & SQLFreifeld23 & ", " & _
                                    "" & SQLFreifeld24 & ", " & _
                                    "'" & Freifeld25 & "', " & _
                                    "'" & Freifeld26 & "', " & _
                                    "'" & Freifeld27 & "', " & _
                                    "'" & Freifeld28 & "', " & _
                                    "'" & Freifeld29 & "', " & _
                                    "?, " & _
                                    "'" & Now().ToString("s") & "'" & _
                                    ")"
                    End If
                    ' Both statements contain exactly 21 ? marks: Freifeld0-Freifeld19 in order,
                    ' then LetzterZugriff_Benutzer. These 21 values must follow that order, and
                    ' adding a parameterised column means inserting its value at the matching
                    ' position.
                    myResponse = mydb.ExecuteSQL(SQLString, _
                                                 Freifeld0, Freifeld1, Freifeld2, Freifeld3, _
                                                 Freifeld4, Freifeld5, Freifeld6, Freifeld7, _
                                                 Freifeld8, Freifeld9, Freifeld10, Freifeld11, _
                                                 Freifeld12, Freifeld13, Freifeld14, Freifeld15, _
                                                 Freifeld16, Freifeld17, Freifeld18, Freifeld19, _
                                                 sUser)
                    ' On success the message is rewritten to "Successful" with MessageID 0.
                    ' Failures pass ExecuteSQL's -1 or -2 and its text through unchanged.
                    If myResponse.IsSuccessful = True Then
                        returnValue.IsSuccessful = True
                        returnValue.Message = "Successful"
                        returnValue.MessageID = 0
                    Else
                        returnValue.IsSuccessful = myResponse.IsSuccessful
                        returnValue.Message = myResponse.Message
                        returnValue.MessageID = myResponse.MessageID
                    End If
                Else
                    returnValue.IsSuccessful = myResponse.IsSuccessful
                    returnValue.Message = myResponse.Message
                    returnValue.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -2
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Bracket-quotes each dot-separated part of a possibly qualified name. A part already
        ''' wrapped in brackets is unwrapped first, with ]] turned back into ], so that it is not
        ''' quoted twice. Example: "dbo.[Kunden]" becomes "[dbo].[Kunden]", and "a]b" becomes
        ''' "[a]]b]" because QuoteIdentifier doubles an inner ].
        ''' </summary>
        Private Shared Function QuoteIdentifier(name As String) As String
            ' The builder is not tied to a connection, so QuoteIdentifier only works because
            ' QuotePrefix and QuoteSuffix are set explicitly.
            Dim builder As New OleDbCommandBuilder()
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            Dim parts As String() = name.Split("."c)
            For i As Integer = 0 To parts.Length - 1
                Dim part As String = parts(i).Trim()
                If part.Length >= 2 AndAlso part.StartsWith("[") AndAlso part.EndsWith("]") Then
                    part = part.Substring(1, part.Length - 2).Replace("]]", "]")
                End If
                parts(i) = builder.QuoteIdentifier(part)
            Next
            Return String.Join(".", parts)
        End Function
        ''' <summary>
        ''' Follows the same sequence as the other Shared wrappers: open the Database, authorise the
        ''' caller through ValidateWebservicePermission with sFunction, delegate, and dispose the
        ''' Database in Finally. Validation failures keep their original MessageID.
        ''' </summary>
        Public Shared Function UpdateUserFields(ConnectionString As String, sFunction As String, _
                                              Datatable As String, IDColumn As String, ID As Integer,
                                              Freifeld0 As String, Freifeld1 As String, Freifeld2 As String, Freifeld3 As String, _
                                              Freifeld4 As String, Freifeld5 As String, Freifeld6 As String, Freifeld7 As String, _
                                              Freifeld8 As String, Freifeld9 As String, Freifeld10 As String, Freifeld11 As String, _
                                              Freifeld12 As String, Freifeld13 As String, Freifeld14 As String, Freifeld15 As String, _
                                              Freifeld16 As String, Freifeld17 As String, Freifeld18 As String, Freifeld19 As String,
                                              Freifeld20 As Date, Freifeld21 As Date, Freifeld22 As Date, Freifeld23 As Date, Freifeld24 As Date,
                                              Freifeld25 As Boolean, Freifeld26 As Boolean, Freifeld27 As Boolean, Freifeld28 As Boolean, Freifeld29 As Boolean,
                                              User As String, Password As String, DeviceID As String) As General_Response
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim myRegistration As General.Registration = New General.Registration(myDB)
            Dim myResponse As General_Response
            Dim myParameter As General.Parameter = New General.Parameter(myDB)
            Dim returnValue As General_Response
            Try
                myResponse = myRegistration.ValidateWebservicePermission(User, Password, sFunction, DeviceID)
                If myResponse.IsSuccessful Then
                    'Methode
                    returnValue = myParameter.UpdateUserFields(sFunction, Datatable, IDColumn, ID, _
                                                    Freifeld0, Freifeld1, Freifeld2, Freifeld3, _
                                                    Freifeld4, Freifeld5, Freifeld6, Freifeld7, _
                                                    Freifeld8, Freifeld9, Freifeld10, Freifeld11, _
                                                    Freifeld12, Freifeld13, Freifeld14, Freifeld15, _
                                                    Freifeld16, Freifeld17, Freifeld18, Freifeld19, _
                                                    Freifeld20, Freifeld21, Freifeld22, Freifeld23, Freifeld24,
                                                    Freifeld25, Freifeld26, Freifeld27, Freifeld28, Freifeld29,
                                User)
                Else
                    returnValue.IsSuccessful = myResponse.IsSuccessful
                    returnValue.Message = myResponse.Message
                    returnValue.MessageID = myResponse.MessageID
                End If
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            Finally
                myDB.Dispose()
            End Try
            Return returnValue
        End Function

    End Class
#End Region

#Region "Registrierung"
    ''' <summary>
    ''' Performs the license, credential, function-right, device, limit and module checks on one
    ''' shared Database. ValidateWebservicePermission chains them in a fixed order and returns the
    ''' first failure. The nested CRC class supplies the checksum and code arithmetic that the
    ''' license check uses.
    ''' </summary>
    Public Class Registration

        Private mydb As General.Database
        ''' <summary>
        ''' Generator value handed to CRC.CRC32 when the license checksum is recomputed.
        ''' </summary>
        Private Const LIZPOLYNOM As Integer = -269544955
        ''' <summary>
        ''' Key that CRC.CodeDecode XORs against the stored request and activation numbers.
        ''' </summary>
        Private Const LIZKEY As String = "polstbcvfwerskjhzvyq"
        Public Sub New(db As General.Database)
            Try
                mydb = db
            Catch ex As Exception
            End Try

        End Sub

        Public Structure UserLogins_Response
            Dim IsSuccessful As Boolean
            Dim Message As String
            Dim MessageID As Integer
            Dim Index As Integer
            Dim UserLogin As String
        End Structure

        ''' <summary>
        ''' Lists the logins a client can offer. Element 0 is the summary, elements 1-3 are the
        ''' three fixed role logins that ValidateLogin recognises, and one further element follows
        ''' for each Personal row with Anmeldung=1. With two such rows the upper bound is 5, giving
        ''' six elements, and the message reads "List successful - Rows: 6".
        ''' </summary>
        Public Shared Function ListUserLogins(ConnectionString As String) As UserLogins_Response()
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim sSQL As String
            Dim dt As DataTable
            Dim returnValue() As UserLogins_Response
            Try
                sSQL = "SELECT * FROM Personal WHERE Anmeldung=1"
                dt = myDB.FillDataTable(sSQL)
                ReDim returnValue(dt.Rows.Count + 3)
                returnValue(0).IsSuccessful = True
                returnValue(0).Message = "List successful - Rows:" & Str(dt.Rows.Count + 4)
                returnValue(0).MessageID = 109
                returnValue(0).Index = 0
                returnValue(0).UserLogin = ""
                returnValue(1).IsSuccessful = True
                returnValue(1).Message = "List successful - Row: 1"
                returnValue(1).Index = 1
                returnValue(1).MessageID = 109
                returnValue(1).UserLogin = "Superuser"
                returnValue(2).IsSuccessful = True
                returnValue(2).Message = "List successful - Row: 2"
                returnValue(2).Index = 2
                returnValue(2).MessageID = 109
                returnValue(2).UserLogin = "Sachbearbeiter"
                returnValue(3).IsSuccessful = True
                returnValue(3).Message = "List successful - Row: 3"
                returnValue(3).MessageID = 109
                returnValue(3).Index = 3
                returnValue(3).UserLogin = "Monteur"
                Dim i As Integer
                For i = 1 To dt.Rows.Count
                    returnValue(i + 3).IsSuccessful = True
                    returnValue(i + 3).Message = "List successful - Row:" & Str(i + 3)
                    returnValue(i + 3).MessageID = 109
                    returnValue(i + 3).Index = i + 3
                    ' Staff logins take the form "ID - FahrerName", for example "17 - Name".
                    ' ValidateLogin relies on this form when it cuts the ID back out of everything
                    ' before the hyphen.
                    returnValue(i + 3).UserLogin = dt.Rows(i - 1)("ID") & " - " & dt.Rows(i - 1)("FahrerName").ToString
                Next
            Catch ex As Exception
                ReDim returnValue(0)
                returnValue(0).IsSuccessful = False
                returnValue(0).Message = ex.Message
                returnValue(0).MessageID = -1
                returnValue(0).UserLogin = ""
            Finally
                myDB.Dispose()
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Checks the credentials against the given domain through PrincipalContext. Any exception,
        ''' such as an unreachable domain, returns False, so it counts as a failed login.
        ''' </summary>
        Public Function ValidateActiveDirectoryLogin(ByVal domain As String, ByVal userName As String, ByVal password As String) As Boolean
            'Name of the domain to authenticate against. Could also be a machine name in the case of workgroup.
            'Active Directory-username associated with the password.
            'Active Directory-password associated with the username.
            Try
                Using pc As PrincipalContext = New PrincipalContext(ContextType.Domain, domain)
                    Return pc.ValidateCredentials(userName, password)
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True only when appSettings "Debug" equals "true" in any letter case. A missing key or a
        ''' configuration error gives False.
        ''' </summary>
        Private Shared Function IsDebugMode() As Boolean
            Try
                Dim debugmode As String = System.Configuration.ConfigurationManager.AppSettings("Debug")
                If (Not String.IsNullOrEmpty(debugmode)) AndAlso debugmode.ToLower() = "true" Then
                    Return True
                End If
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Finds the Lizenzen row by Lizenznummer1 and recomputes a CRC32 over Lizenznummer1-5
        ''' joined and encoded as UTF-32, comparing it with the code stored in Lizenznummer6 and 7.
        ''' For "03" it also checks the request and activation numbers against values derived from
        ''' the connection string. Debug mode skips everything and reports the license as valid.
        ''' </summary>
        Private Function ValidateLicenseNr(sLicenseNr1 As String) As General_Response
            Dim returnValue As General_Response
            If IsDebugMode() Then
                returnValue.IsSuccessful = True
                returnValue.Message = "License number is valid."
                returnValue.MessageID = 0
                Return returnValue
            End If

            Try
                ' Lizenznummer1 is written into the SQL text as a quoted literal; the callers here
                ' pass the constant "03".
                Dim myDataReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT * FROM Lizenzen WHERE Lizenznummer1='" & sLicenseNr1 & "'")
                If myDataReader Is Nothing Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "License data could not be read."
                    returnValue.MessageID = -1
                    Return returnValue
                End If

                If myDataReader.HasRows Then
                    myDataReader.Read()
                    Dim sLicenseNr As String = myDataReader("Lizenznummer1") & myDataReader("Lizenznummer2") & _
                                               myDataReader("Lizenznummer3") & myDataReader("Lizenznummer4") & myDataReader("Lizenznummer5")
                    ' String.Format uses the column text as the format and ignores "!@@@@" as an
                    ' unused argument, so each part is the stored text with spaces turned into
                    ' zeros. Lizenznummer6 and Lizenznummer7 are then joined.
                    Dim sLicenseCode As String = String.Format(myDataReader("Lizenznummer6"), "!@@@@").Replace(" ", "0") & _
                                                 String.Format(myDataReader("Lizenznummer7"), "!@@@@").Replace(" ", "0")
                    Dim sCode As String
                    sCode = sLicenseCode

                    Dim sData As Byte()
                    Dim sData2 As Long
                    sData = System.Text.Encoding.UTF32.GetBytes(sLicenseNr)
                    sData2 = LIZPOLYNOM


                    ' Hex writes the Long in uppercase without leading zeros, and Right keeps at
                    ' most its last eight digits. The stored code must match that text exactly.
                    If sCode = Replace(Right(Hex(CRC.CRC32(sData, sData2)), 8), " ", "0") Then

                        ' Only "03" runs further checks. For "01", "02" and any other value,
                        ' returnValue keeps its default fields: IsSuccessful False and MessageID
                        ' 0.
                        Select Case sLicenseNr1
                            Case "01"
                            Case "02"
                            Case "03"
                                Dim sSerNr As Long
                                ' Prefixing "&H" makes the implicit String-to-Long conversion read
                                ' the column as hexadecimal, so "1A" becomes 26.
                                sSerNr = "&H" & myDataReader("Lizenznummer4")

                                Dim sLic1 As String
                                Dim sLic2 As String
                                ' Each expected code is a 14-digit rounded logarithm of
                                ' DBSerNum(connection string) combined with the 6-digit serial. In
                                ' sLic1 the serial comes after the digits; in sLic2 it comes
                                ' before them, with a different base. With serial 26, the serial
                                ' part is "000026".
                                sLic1 = Format$(Math.Round(Math.Log(CRC.DBSerNum(mydb.ConnectionString)) / Math.Log(Math.Sqrt(7)) * 1000000000000), "00000000000000") _
                                        & Format$(sSerNr, "000000")
                                sLic2 = Format$(Math.Round(Math.Log(CRC.DBSerNum(mydb.ConnectionString)) / Math.Log(Math.Atan(75)) * 1000000000000), "00000000000000")
                                sLic2 = Format$(sSerNr, "000000") & sLic2

                                ' Both stored numbers must decode through CodeDecode with LIZKEY
                                ' to exactly these strings. The first mismatch is reported with
                                ' MessageID 104 and the expected value in the message.
                                If sLic1 = CRC.CodeDecode(CStr(myDataReader("Anfragenummer")), LIZKEY) Then
                                    If sLic2 = CRC.CodeDecode(CStr(myDataReader("Aktivierungsnummer")), LIZKEY) Then
                                        returnValue.IsSuccessful = True
                                        returnValue.Message = "License number is valid."
                                        returnValue.MessageID = 0
                                    Else
                                        returnValue.IsSuccessful = False
                                        returnValue.Message = "Invalid license number (CRC.LIZKEY:Aktivierungsnummer):" & sLic2
                                        returnValue.MessageID = 104
                                    End If
                                Else
                                    returnValue.IsSuccessful = False
                                    returnValue.Message = "Invalid license number (CRC.LIZKEY:Anfragenummer):" & sLic1
                                    returnValue.MessageID = 104
                                End If
                            Case Else
                        End Select
                    Else
                        returnValue.IsSuccessful = False
                        returnValue.Message = "Invalid license number (CRC.LIZPOLYNOM):" & sLicenseCode
                        returnValue.MessageID = 104
                    End If
                Else
                    returnValue.IsSuccessful = False
                    returnValue.Message = "No license found for license number:" & sLicenseNr1
                    returnValue.MessageID = 104
                    Return returnValue

                End If
                myDataReader.Close()
                Return returnValue
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
                Return returnValue
            End Try
        End Function

        ''' <summary>
        ''' Three fixed role logins are checked against Parameter row 1: Superuser against Modul1,
        ''' Sachbearbeiter against Modul2 and Monteur against Modul3, each bound as a parameter. Any
        ''' other user is looked up in Personal. Any exception leaves the Try without a Return, so
        ''' the function returns its default, False.
        ''' </summary>
        Private Function ValidateLogin(sUser As String, sPassword As String, Optional ByRef bSuperuser As Boolean = False) As Boolean
            Dim sSQL As String
            Dim dt As New DataTable
            Try
                If sUser = "Superuser" Then
                    sSQL = "SELECT ParameterNr, Modul1 FROM Parameter WHERE (ParameterNr = 1) AND (Modul1 = ?)"
                    dt = mydb.FillDataTable(sSQL, sPassword)
                    ' Exactly one matching row is required, so a duplicate ParameterNr 1 row with
                    ' the same value also fails the login.
                    If dt.Rows.Count = 1 Then
                        bSuperuser = True
                        Return True
                    Else
                        Return False
                    End If
                ElseIf sUser = "Sachbearbeiter" Then
                    sSQL = "SELECT ParameterNr, Modul2 FROM Parameter WHERE (ParameterNr = 1) AND (Modul2 = ?)"
                    dt = mydb.FillDataTable(sSQL, sPassword)
                    If dt.Rows.Count = 1 Then
                        Return True
                    Else
                        Return False
                    End If
                ElseIf sUser = "Monteur" Then
                    sSQL = "SELECT ParameterNr, Modul3 FROM Parameter WHERE (ParameterNr = 1) AND (Modul3 = ?)"
                    dt = mydb.FillDataTable(sSQL, sPassword)
                    If dt.Rows.Count = 1 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    sSQL = "SELECT ID, Anmeldung, Superuser, Passwort, WindowsAuthentifizierung, Benutzer, Domäne FROM Personal WHERE ID=? AND Anmeldung=1 "
                    ' The ID is the text before " - ": for "17 - Name", InStr finds the hyphen at
                    ' position 4 and Mid takes the first 2 characters, "17". Without a hyphen the
                    ' length becomes -2, Mid throws, and the login fails through the Catch.
                    dt = mydb.FillDataTable(sSQL, Mid(sUser, 1, InStr(sUser, "-") - 2))
                    If dt.Rows.Count = 1 Then
                        ' An active staff member with WindowsAuthentifizierung off must supply
                        ' exactly the stored Passwort. Superuser = 1 also sets the ByRef flag.
                        If dt.Rows(0)("WindowsAuthentifizierung") = False And dt.Rows(0)("Passwort") = sPassword Then
                            If dt.Rows(0)("Superuser") = 1 Then
                                bSuperuser = True
                            End If
                            Return True
                        ElseIf dt.Rows(0)("WindowsAuthentifizierung") = True And ValidateActiveDirectoryLogin(dt.Rows(0)("Domäne"), dt.Rows(0)("Benutzer"), sPassword) Then
                            If dt.Rows(0)("Superuser") = 1 Then
                                bSuperuser = True
                            End If
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Runs a reduced form of ValidateWebservicePermission: empty inputs (101-103), license
        ''' "03", credentials (105) and device permission (107), but not the function right, limits
        ''' or modules. There is no Catch, so an unexpected exception reaches the caller after the
        ''' Finally has disposed the Database.
        ''' </summary>
        Public Shared Function ValidateLogin(ConnectionString As String, User As String, Password As String, DeviceID As String) As General_Response
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim myRegistration As General.Registration = New General.Registration(myDB)
            Dim bWebservice As Boolean
            Dim returnValue As General_Response
            Try
                If User = "" Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "No User data"
                    returnValue.MessageID = 101
                    Return returnValue
                End If

                If Password = "" Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "No Password data"
                    returnValue.MessageID = 102
                    Return returnValue
                End If

                If DeviceID = "" Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "No Device data"
                    returnValue.MessageID = 103
                    Return returnValue
                End If

                Dim myResponse As General_Response
                ' Prüft ob gültige (min. Führerscheinkontrolle) Lizenz vorhanden ist
                myResponse = myRegistration.ValidateLicenseNr(CStr("03"))
                ' A license failure is passed through unchanged, usually MessageID 104, or -1 when
                ' the license data cannot be read.
                If Not myResponse.IsSuccessful Then
                    returnValue.IsSuccessful = myResponse.IsSuccessful
                    returnValue.Message = myResponse.Message
                    returnValue.MessageID = myResponse.MessageID
                    Return returnValue
                End If

                ' Prüft den User und PW
                If myRegistration.ValidateLogin(User, Password) = False Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "Authentication failed"
                    returnValue.MessageID = 105
                    Return returnValue
                End If

                ' Prüft die DevicID und User in der Webservice Tabelle nach
                If myRegistration.ValidateRight(DeviceID, bWebservice) = False Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "Device ID - No Permit"
                    returnValue.MessageID = 107
                    Return returnValue
                ElseIf Not bWebservice Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "Device ID - No Permit"
                    returnValue.MessageID = 107
                    Return returnValue
                End If

                returnValue.IsSuccessful = True
                returnValue.Message = "Permit Issued"
                returnValue.MessageID = 100
                Return returnValue
            Finally
                myDB.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Denies only when exactly one Berechtigungen row exists for this login and form and its
        ''' gesperrt flag is True (106). No row, or several rows, grants access with 100. A query
        ''' error gives -1.
        ''' </summary>
        Public Function ValidateRight(ByVal sUser As String, ByVal sFunction As String) As General_Response
            Dim dt As New DataTable
            Dim sSQL As String
            Dim returnValue As General_Response
            Try
                sSQL = "SELECT gesperrt FROM Berechtigungen WHERE Anmeldename=? AND Formular=?"
                dt = mydb.FillDataTable(sSQL, sUser, sFunction)
                If dt.Rows.Count = 1 AndAlso dt.Rows(0)("gesperrt") = True Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "User Login - No Permit"
                    returnValue.MessageID = 106
                Else
                    returnValue.IsSuccessful = True
                    returnValue.Message = "Permit Issued"
                    returnValue.MessageID = 100
                End If
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns True only when exactly one MobileGeräte row has this device ID, and copies its
        ''' Webservice column into bWebservice. An exception leaves the function at its default
        ''' False and leaves bWebservice unchanged.
        ''' </summary>
        Public Function ValidateRight(ByVal sDeviceID As String, Optional ByRef bWebservice As Boolean = False) As Boolean
            Dim dt As New DataTable
            Dim sSQL As String
            Try
                sSQL = "SELECT * FROM MobileGeräte WHERE GeräteID=?"
                dt = mydb.FillDataTable(sSQL, sDeviceID)
                If dt.Rows.Count = 1 Then
                    ValidateRight = True
                    bWebservice = dt.Rows(0)("Webservice")
                Else
                    ValidateRight = False
                    bWebservice = False
                End If
            Catch ex As Exception
            End Try
        End Function


        ''' <summary>
        ''' Only license "03" combined with one of the listed driver-check forms does a count; other
        ''' forms under "03" return True. For "01", "02" and any other license number, and after any
        ''' exception, the function ends without assignment and returns False.
        ''' </summary>
        Public Function ValidateUserLimit(ByVal sLicenseNr1 As String, ByVal sFunction As String) As Boolean
            Try
                Dim myDataReader As OleDbDataReader
                Dim sLastLicense As String
                Dim iLicenseLimit As Integer
                Select Case sLicenseNr1
                    Case "01"
                    Case "02"
                    Case "03"
                        Select Case sFunction
                            Case "frmPersonalFührerscheinkontrolle", "frmPersonalFührerscheinkontrollen", "frmAbfahrtskontrolleVorlagen", "frmAbfahrtskontrolleDetail", "frmPersonalAbfahrtskontrollen"
                                myDataReader = mydb.FillSqlDataReader("SELECT * FROM Lizenzen WHERE Lizenznummer1='03' ORDER BY Lizenznummer3 DESC")
                                If myDataReader.HasRows Then
                                    myDataReader.Read()
                                    ' The first character of the highest Lizenznummer3 selects the
                                    ' allowed count, so "3" allows 50. A character outside 0-9 and
                                    ' A-F leaves the limit at 0, which is treated as unlimited.
                                    sLastLicense = Left(myDataReader("Lizenznummer3"), 1)
                                    Select Case sLastLicense
                                        Case "0"
                                            iLicenseLimit = 0
                                        Case "1"
                                            iLicenseLimit = 10
                                        Case "2"
                                            iLicenseLimit = 25
                                        Case "3"
                                            iLicenseLimit = 50
                                        Case "4"
                                            iLicenseLimit = 100
                                        Case "5"
                                            iLicenseLimit = 150
                                        Case "6"
                                            iLicenseLimit = 200
                                        Case "7"
                                            iLicenseLimit = 250
                                        Case "8"
                                            iLicenseLimit = 300
                                        Case "9"
                                            iLicenseLimit = 400
                                        Case "A"
                                            iLicenseLimit = 500
                                        Case "B"
                                            iLicenseLimit = 600
                                        Case "C"
                                            iLicenseLimit = 750
                                        Case "D"
                                            iLicenseLimit = 1000
                                        Case "E"
                                            iLicenseLimit = 2500
                                        Case "F"
                                            iLicenseLimit = 5000
                                    End Select
                                    If iLicenseLimit = 0 Then
                                        ValidateUserLimit = True
                                    Else
                                        ' Counts Personal rows with Fahrer=1 and Aktuell=0.
                                        Dim myLimitReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT COUNT(ID) AS Limit FROM Personal WHERE Fahrer=1 AND Aktuell=0")
                                        myLimitReader.Read()
                                        ' The test uses >, so the limit itself is still allowed:
                                        ' with a limit of 50, 50 counted drivers pass and 51 fail.
                                        If myLimitReader("Limit") > iLicenseLimit Then
                                            ValidateUserLimit = False
                                        Else
                                            ValidateUserLimit = True
                                        End If
                                    End If
                                Else
                                    ValidateUserLimit = False
                                End If
                                myDataReader.Close()
                            Case Else
                                Return True
                        End Select
                End Select
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Same license table and fallthrough rules as ValidateUserLimit, but it applies only to
        ''' the form frmMobileGeräteFührerscheinkontrolle and counts MobileGeräte rows with
        ''' Webservice=1.
        ''' </summary>
        Public Function ValidateDeviceLimit(ByVal sLicenseNr1 As String, ByVal sFunction As String) As Boolean
            Try
                Dim myDataReader As OleDbDataReader
                Dim sLastLicense As String
                Dim iLicenseLimit As Integer
                Select Case sLicenseNr1
                    Case "01"
                    Case "02"
                    Case "03"
                        Select Case sFunction
                            Case "frmMobileGeräteFührerscheinkontrolle"
                                myDataReader = mydb.FillSqlDataReader("SELECT * FROM Lizenzen WHERE Lizenznummer1='03' ORDER BY Lizenznummer3 DESC")
                                If myDataReader.HasRows Then
                                    myDataReader.Read()
                                    sLastLicense = Left(myDataReader("Lizenznummer3"), 1)
                                    Select Case sLastLicense
                                        Case "0"
                                            iLicenseLimit = 0
                                        Case "1"
                                            iLicenseLimit = 10
                                        Case "2"
                                            iLicenseLimit = 25
                                        Case "3"
                                            iLicenseLimit = 50
                                        Case "4"
                                            iLicenseLimit = 100
                                        Case "5"
                                            iLicenseLimit = 150
                                        Case "6"
                                            iLicenseLimit = 200
                                        Case "7"
                                            iLicenseLimit = 250
                                        Case "8"
                                            iLicenseLimit = 300
                                        Case "9"
                                            iLicenseLimit = 400
                                        Case "A"
                                            iLicenseLimit = 500
                                        Case "B"
                                            iLicenseLimit = 600
                                        Case "C"
                                            iLicenseLimit = 750
                                        Case "D"
                                            iLicenseLimit = 1000
                                        Case "E"
                                            iLicenseLimit = 2500
                                        Case "F"
                                            iLicenseLimit = 5000
                                    End Select
                                    If iLicenseLimit = 0 Then
                                        ValidateDeviceLimit = True
                                    Else
                                        Dim myLimitReader As OleDbDataReader = mydb.FillSqlDataReader("SELECT COUNT(ID) AS Limit FROM MobileGeräte WHERE Webservice=1")
                                        myLimitReader.Read()
                                        If myLimitReader("Limit") > iLicenseLimit Then
                                            ValidateDeviceLimit = False
                                        Else
                                            ValidateDeviceLimit = True
                                        End If
                                    End If
                                Else
                                    ValidateDeviceLimit = False
                                End If
                                myDataReader.Close()
                            Case Else
                                Return True
                        End Select
                End Select
            Catch ex As Exception
            End Try
        End Function


        ''' <summary>
        ''' Reads the second character of the highest Lizenznummer3 as a hex digit and expands it
        ''' into four bits, one per module. If no license row exists, the empty text makes
        ''' HexStringToBinary throw, and the function returns its default, False. For "01", "02" and
        ''' other license numbers it also returns False.
        ''' </summary>
        Public Function ValidateLicenseModule(ByVal sLicenseNr1 As String, ByVal sFunction As String) As Boolean
            Dim myDataReader As OleDbDataReader
            Dim sLastLicense As String = ""
            Try
                Select Case sLicenseNr1
                    Case "01"
                    Case "02"
                    Case "03"
                        myDataReader = mydb.FillSqlDataReader("SELECT * FROM Lizenzen WHERE Lizenznummer1='03' ORDER BY Lizenznummer3 DESC")
                        If myDataReader.HasRows Then
                            myDataReader.Read()
                            sLastLicense = myDataReader("Lizenznummer3")
                        End If
                        myDataReader.Close()
                        Select Case sFunction
                            Case "frmPersonalFührerscheinkontrolle", "frmPersonalFührerscheinkontrollen"
                                ' The leftmost bit, value 8, enables the driving-licence check
                                ' forms. For "C" the bits are "1100", so the forms are allowed;
                                ' for "5" they are "0101", so they are refused.
                                If Left(General.Registration.CRC.HexStringToBinary(Mid(sLastLicense, 2, 1)), 1) = "1" Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Case "frmAbfahrtskontrolleVorlagen", "frmAbfahrtskontrolleDetail", "frmPersonalAbfahrtskontrollen"
                                If Mid(General.Registration.CRC.HexStringToBinary(Mid(sLastLicense, 2, 1)), 2, 1) = "1" Then
                                    ValidateLicenseModule = True
                                Else
                                    ValidateLicenseModule = False
                                End If
                                Return True
                            Case Else
                                Return True
                        End Select
                End Select
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Binds a pre-registered device to a real device ID. The user must log in and must not be
        ''' blocked for admMobileGeräte. The device's row is then updated with the ID, a short name
        ''' and Webservice=1, and its activation code is cleared so it cannot be used again. No
        ''' license or device-limit check runs here.
        ''' </summary>
        Public Shared Function ActivateMobileDevice(ConnectionString As String, Aktivierungscode As String, GeräteID As String, Kurzbezeichnung As String, User As String, Password As String) As General_Response
            Dim myDB As General.Database = New General.Database(ConnectionString)
            Dim myRegistration As General.Registration = New General.Registration(myDB)
            Dim myResponse As General_Response
            Dim returnValue As General_Response
            Dim sSQL As String
            Dim dt As New DataTable
            Try
                If Not myRegistration.ValidateLogin(User, Password) Then
                    returnValue.IsSuccessful = False
                    returnValue.Message = "Authentication failed"
                    returnValue.MessageID = 105
                    Return returnValue
                End If
                myResponse = myRegistration.ValidateRight(User, "admMobileGeräte")
                If myResponse.IsSuccessful Then
                    sSQL = "SELECT * FROM MobileGeräte WHERE GeräteID=? AND Aktivierungscode=?"
                    dt = myDB.FillDataTable(sSQL, Aktivierungscode, Aktivierungscode)
                    If dt.Rows.Count = 1 Then
                        sSQL = "SELECT * FROM MobileGeräte WHERE GeräteID=?"
                        dt = myDB.FillDataTable(sSQL, GeräteID)
                        ' The new device ID must not already be in use, otherwise the call returns
                        ' 115 and nothing is changed.
                        If dt.Rows.Count = 0 Then
                            sSQL = "UPDATE MobileGeräte SET " & _
                                     "GeräteID=?, " & _
                                     "Kurzbezeichnung=?, " & _
                                     "Webservice=1, " & _
                                     "Aktivierungscode=NULL, " & _
                                     "LetzterZugriff_Benutzer=?, " & _
                                     "LetzterZugriff_Datum='" & Now().ToString("s") & "' " & _
                                     "WHERE GeräteID=? AND Aktivierungscode=?"
                            myResponse = myDB.ExecuteSQL(sSQL, GeräteID, Kurzbezeichnung, User, Aktivierungscode, Aktivierungscode)
                            If myResponse.IsSuccessful Then
                                returnValue.IsSuccessful = True
                                returnValue.Message = "Activation successful"
                                returnValue.MessageID = 116
                            Else
                                returnValue.IsSuccessful = myResponse.IsSuccessful
                                returnValue.Message = myResponse.Message
                                returnValue.MessageID = myResponse.MessageID
                            End If
                        Else
                            returnValue.IsSuccessful = False
                            returnValue.Message = "Device ID already activated"
                            returnValue.MessageID = 115
                        End If
                    Else
                        returnValue.IsSuccessful = False
                        returnValue.Message = "No matching Activation code"
                        returnValue.MessageID = 114
                    End If
                Else
                    returnValue.IsSuccessful = myResponse.IsSuccessful
                    returnValue.Message = myResponse.Message
                    returnValue.MessageID = myResponse.MessageID
                End If
            Catch ex As SqlException
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -2
            Catch ex As Exception
                returnValue.IsSuccessful = False
                returnValue.Message = ex.Message
                returnValue.MessageID = -1
            Finally
                myDB.Dispose()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Runs every permission check in a fixed order and returns the first failure: empty user,
        ''' password or device (101, 102, 103), license (104 or -1), credentials (105), function
        ''' right (106 or -1), device (107), user limit (108), device limit (108) and module (113).
        ''' Only when every check passes does it return 100, "Permit Issued".
        ''' </summary>
        Public Function ValidateWebservicePermission(ByVal sUser As String, ByVal sPassword As String, ByVal sFunction As String, ByVal sDeviceID As String) As General_Response
            Dim returnValue As General_Response
            Dim bWebservice As Boolean
            If sUser = "" Then
                returnValue.IsSuccessful = False
                returnValue.Message = "No User data"
                returnValue.MessageID = 101
                Return returnValue
            End If

            If sPassword = "" Then
                returnValue.IsSuccessful = False
                returnValue.Message = "No Password data"
                returnValue.MessageID = 102
                Return returnValue
            End If

            If sDeviceID = "" Then
                returnValue.IsSuccessful = False
                returnValue.Message = "No Device data"
                returnValue.MessageID = 103
                Return returnValue
            End If

            Dim myResponse As General_Response
            ' Prüft ob gültige (min. Führerscheinkontrolle) Lizenz vorhanden ist
            myResponse = ValidateLicenseNr(CStr("03"))
            If Not myResponse.IsSuccessful Then
                returnValue.IsSuccessful = myResponse.IsSuccessful
                returnValue.Message = myResponse.Message
                returnValue.MessageID = myResponse.MessageID
                Return returnValue
            End If

            ' Prüft den User und PW
            If Not (ValidateLogin(sUser, sPassword)) Then
                returnValue.IsSuccessful = False
                returnValue.Message = "Authentication failed"
                returnValue.MessageID = 105
                Return returnValue
            End If

            ' Prüft die Berechtigung des Users auf die Funktion (Sachbearbeiter,Monteur - einzelne Funktionen)
            myResponse = ValidateRight(sUser, sFunction)
            If myResponse.IsSuccessful = False Then
                returnValue.IsSuccessful = myResponse.IsSuccessful
                returnValue.Message = myResponse.Message
                returnValue.MessageID = myResponse.MessageID
                Return returnValue
            End If

            ' Prüft die DevicID und User in der Webservice Tabelle nach
            If ValidateRight(sDeviceID, bWebservice) = False Then
                returnValue.IsSuccessful = False
                returnValue.Message = "Device ID - No Permit"
                returnValue.MessageID = 107
                Return returnValue
            ElseIf Not bWebservice Then
                returnValue.IsSuccessful = False
                returnValue.Message = "Device ID - No Permit"
                returnValue.MessageID = 107
                Return returnValue
            End If

            ' Prüft die Lizenz auf Benutzerbeschränkung
            If ValidateUserLimit("03", sFunction) = False Then
                returnValue.IsSuccessful = False
                returnValue.Message = "License - Limit exceeded"
                returnValue.MessageID = 108
                Return returnValue
            End If

            ' Prüft die Lizenz auf Geräte
            If ValidateDeviceLimit("03", sFunction) = False Then
                returnValue.IsSuccessful = False
                returnValue.Message = "License - Limit exceeded"
                returnValue.MessageID = 108
                Return returnValue
            End If

            ' Prüft die Lizenz auf Module
            If ValidateLicenseModule("03", sFunction) = False Then
                returnValue.IsSuccessful = False
                returnValue.Message = "License - Module not available"
                returnValue.MessageID = 113
                Return returnValue
            End If

            returnValue.IsSuccessful = True
            returnValue.Message = "Permit Issued"
            returnValue.MessageID = 100
            Return returnValue

        End Function

        ''' <summary>
        ''' Table-driven CRC-32 in reflected form plus small text helpers for the license check. The
        ''' lookup table is shared state, and CRC32 rebuilds it from the given polynomial on every
        ''' call before using it.
        ''' </summary>
        Private Class CRC
            Private Shared bCRC32Init As Boolean
            Private Shared nCRC32LookUp() As Long


            ''' <summary>
            ''' For each byte, the low byte of the running value XOR the data byte selects a table
            ''' entry, the running value shifts right by 8, and the entry is XORed in. The result is
            ''' complemented at the end. The starting value defaults to &amp;HFFFFFFFF.
            ''' </summary>
            Public Shared Function CRC32(ByRef Bytes() As Byte, ByRef Polynom As Long, Optional nResult As Long = &HFFFFFFFF) As Long
                Dim lIndex As Long
                Dim bData As Long

                CRC32_Init(Polynom)

                For lIndex = 0 To UBound(Bytes)
                    bData = (nResult And &HFF) Xor Bytes(lIndex)
                    ' Masking off the low byte and dividing by 256, then keeping 24 bits, acts as
                    ' a logical shift right by 8, so no sign bits are carried in from the Long.
                    nResult = ((nResult And &HFFFFFF00) \ &H100) And &HFFFFFF ' nResult >> 8
                    nResult = nResult Xor nCRC32LookUp(bData)
                Next

                CRC32 = Not (nResult)
            End Function

            Public Shared Sub CRC32_Init(ByVal nPolynom As Long)
                Dim nIndex As Long
                Dim nPolyCopy As Long
                Dim nBitIndex As Long
                ReDim nCRC32LookUp(255)

                ' Builds the 256-entry table. Each byte value is shifted right one bit at a time,
                ' eight times, and the polynomial is XORed in whenever the bit shifted out was 1.
                For nIndex = 0 To &HFF
                    nPolyCopy = nIndex
                    For nBitIndex = 0 To 7
                        If (nPolyCopy And &H1) <> 0 Then
                            ' Clearing bit 0, halving and masking to 31 bits acts as a logical
                            ' shift right by one, without sign extension.
                            nPolyCopy = ((nPolyCopy And &HFFFFFFFE) \ &H2) And &H7FFFFFFF
                            nPolyCopy = nPolyCopy Xor nPolynom
                        Else
                            nPolyCopy = ((nPolyCopy And &HFFFFFFFE) \ &H2) And &H7FFFFFFF
                        End If
                    Next
                    nCRC32LookUp(nIndex) = nPolyCopy
                Next
                bCRC32Init = True
            End Sub


            ''' <summary>
            ''' Sums the character codes of the uppercased string: "ab" becomes "AB", and 65 + 66
            ''' gives 131. Because it is only a sum, "BA" gives the same value. An empty string
            ''' gives 0.
            ''' </summary>
            Public Shared Function DBSerNum(Database As String) As Long
                Dim DBSerial As Long
                Dim position As Integer
                DBSerial = 0
                For position = 1 To Len(Database)
                    ' Mid with no length returns the rest of the string, and Asc reads only its
                    ' first character, so each step adds one character's code.
                    DBSerial = DBSerial + Asc(Mid(UCase(Database), position))
                Next
                DBSerNum = DBSerial
            End Function

            ''' <summary>
            ''' XORs each character with the matching character of the key, repeated as needed.
            ''' Applying it twice with the same key gives back the original text. The key is doubled
            ''' until it is at least as long as the text and then cut to that length, so a
            ''' 20-character key for a 34-character text becomes 40 characters and is then cut to
            ''' 34.
            ''' </summary>
            Public Shared Function CodeDecode(Text As String, Schlüssel As String) As String
                While Len(Schlüssel) < Len(Text)
                    Schlüssel = Schlüssel + Schlüssel
                End While
                Schlüssel = Left(Schlüssel, Len(Text))
                Dim i As Long
                Dim temp As Long
                Dim temp2 As Long
                For i = 1 To Len(Text)
                    temp = Asc(Mid$(Text, i, 1))
                    temp2 = Asc(Mid$(Schlüssel, i, 1))
                    ' The Mid$ statement replaces one character in place in the local copy of
                    ' Text, so the string keeps its length.
                    Mid$(Text, i, 1) = Chr(temp Xor temp2)
                Next i
                CodeDecode = Text
            End Function

            ''' <summary>
            ''' Parses hex and returns binary digits padded to at least four: "C" gives 12 and
            ''' "1100", "3" gives "0011". Longer input is not truncated, so "1F" gives "11111", and
            ''' empty input throws FormatException.
            ''' </summary>
            Public Shared Function HexStringToBinary(ByVal hexString As String) As String
                Return Convert.ToString(Int32.Parse(hexString, System.Globalization.NumberStyles.HexNumber), 2).PadLeft(4, "0")
            End Function
        End Class

    End Class
#End Region

#Region "Misc"
    Public Class Misc
        ''' <summary>
        ''' Rounds half away from zero. 1.25 to 1 decimal becomes 12.5 + 0.5 = 13, then 1.3, and
        ''' -1.25 becomes -1.3, whereas Math.Round's default rounding to even gives 1.2. Negative
        ''' decimals round to tens: 125 with -1 gives 130. Zero returns 0.
        ''' </summary>
        Public Shared Function Round(value As Double, decimals As Integer) As Double
            Dim sign As Integer = Math.Sign(value)
            value = Math.Abs(value)
            value *= Math.Pow(10, decimals)
            value += 0.5
            value = Math.Floor(value) / Math.Pow(10, decimals)
            Return sign * value
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Common result of the checks and commands. An unassigned instance has IsSuccessful False and
    ''' MessageID 0, the same ID that success uses, so callers must test IsSuccessful rather than
    ''' MessageID.
    ''' </summary>
    Public Structure General_Response
        Dim IsSuccessful As Boolean
        Dim Message As String
        Dim MessageID As Integer
    End Structure

End Class
