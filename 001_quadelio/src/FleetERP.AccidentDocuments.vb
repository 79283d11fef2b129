Imports System.DirectoryServices.AccountManagement
Imports quadelio.General
Imports Microsoft.Data.SqlClient

Partial Public Class FleetERP

	Partial Public Class Accidents


		''' <summary>
		''' Stores one uploaded file for an accident and registers it in UnfallDokumente. The steps
		''' run in a fixed order, and each runs only if the one before succeeded: check the user's
		''' right on "frmFahrzeugeDetail", read the storage directory from parameter 8002, check the
		''' file name, write the decoded Base64 content to disk, insert the row with the full path,
		''' and read back the new identity. Because the row is inserted only after the write reports
		''' success, a failed write never creates a row. On success the response carries Identity
		''' and MessageID 700; any failing step's own status is passed back unchanged.
		''' </summary>
		Public Function CreateAccidentDocument(UnfallID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As Date, Base64Stream As String, User As String) As Database.Insert_Response

			' All three helpers that take a database share mydb, the connection of this Accidents
			' instance. The identity query below therefore runs on the same connection as the
			' insert.
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gParameter As General.Parameter = New General.Parameter(mydb)
			Dim gResult As General_Response
			Dim gPathResult As General.Parameter.Parameter_Response
			Dim files As General.Files = New General.Files()
			Dim dPath As String

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then

					' The Text of parameter 8002 is used as the directory that receives the file.
					' If the lookup fails, its IsSuccessful, Message and MessageID are returned
					' and nothing is written.
					gPathResult = gParameter.GetParameter(8002)
					If (gPathResult.IsSuccessful) Then

						Dim sql As String
						Dim sqlDatum As String
						dPath = gPathResult.Text

						' A trailing backslash is added so that dPath & Dateiname lands inside the
						' directory. For example, "X:\Docs" plus "a.pdf" gives "X:\Docs\a.pdf"
						' rather than "X:\Docsa.pdf".
						If Not dPath.EndsWith("\") Then
							dPath += "\"
						End If

						' GetFullPath resolves ".." and relative segments on both sides before
						' they are compared. With base "X:\Docs\", the name "..\b.pdf" resolves to
						' "X:\b.pdf", which does not start with the base and is rejected. An empty
						' name resolves to the base itself, which is rejected by the length test.
						' A plain "a.pdf" passes both tests. The comparison ignores case, matching
						' how Windows treats paths.
						Dim fullBase As String = System.IO.Path.GetFullPath(dPath)
						Dim fullTarget As String = System.IO.Path.GetFullPath(dPath & Dateiname)
						If (Not fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)) OrElse fullTarget.Length <= fullBase.Length Then
							' The exception is thrown inside the Try block. The general Catch
							' turns it into IsSuccessful False, with this message and MessageID
							' -1.
							Throw New ArgumentException("Invalid file name", "Dateiname")
						End If

						' The path written here is the unnormalized dPath & Dateiname. The same
						' string is stored in Pfad, and GetAccidentDocuments later reads the file
						' from that path.
						gResult = files.WriteBase64StreamToFile(Base64Stream, dPath & Dateiname)
						If (gResult.IsSuccessful) Then

							' Comparing a Date with Nothing in VB tests for the default value,
							' DateTime.MinValue, so that value is stored as NULL. Both branches
							' end with ", '", which opens the quoted user value that follows. This
							' keeps the VALUES list aligned whichever branch runs.
							If (Datum = Nothing) Then
								sqlDatum = "NULL, '"
							Else
								sqlDatum = "'" & Datum.ToString("s") & "', '"
							End If
							' Text values have their single quotes doubled, so a name like O'Neil
							' is written as O''Neil. Integer values are written as quoted
							' literals. LetzterZugriff_Datum records the server's current time in
							' the sortable "s" format (yyyy-MM-ddTHH:mm:ss).
							sql = "INSERT INTO UnfallDokumente (UnfallID, Bezeichnung, Pfad, PersonalID, Datum, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & UnfallID & "', '" & Replace(Bezeichnung, "'", "''") & "', '" & Replace(dPath & Dateiname, "'", "''") & "', '" & PersonalID.ToString & "', " & sqlDatum & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"
							gResult = mydb.ExecuteSQL(sql)
							' @@IDENTITY is queried right after the insert on the same connection.
							' The reader is read whether or not the insert succeeded, but its
							' value is copied into Identity only on success.
							Dim dr As Data.OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
							dr.Read()
							If (gResult.IsSuccessful) Then CreateAccidentDocument.Identity = dr.Item("ID")
							dr.Close()
							If (gResult.IsSuccessful) Then
								CreateAccidentDocument.IsSuccessful = True
								CreateAccidentDocument.Message = "Accident successfully created"
								CreateAccidentDocument.MessageID = 700
							Else
								CreateAccidentDocument.IsSuccessful = gResult.IsSuccessful
								CreateAccidentDocument.Message = gResult.Message
								CreateAccidentDocument.MessageID = gResult.MessageID
							End If
						Else
							CreateAccidentDocument.IsSuccessful = gResult.IsSuccessful
							CreateAccidentDocument.Message = gResult.Message
							CreateAccidentDocument.MessageID = gResult.MessageID
						End If
					Else
						CreateAccidentDocument.IsSuccessful = gPathResult.IsSuccessful
						CreateAccidentDocument.Message = gPathResult.Message
						CreateAccidentDocument.MessageID = gPathResult.MessageID
					End If
				Else
					CreateAccidentDocument.IsSuccessful = gResult.IsSuccessful
					CreateAccidentDocument.Message = gResult.Message
					CreateAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				CreateAccidentDocument.IsSuccessful = False
				CreateAccidentDocument.Message = ex.Message
				CreateAccidentDocument.MessageID = -1
			End Try


		End Function

		''' <summary>
		''' Entry point for web service callers. It opens its own Database from ConnectionString and
		''' checks the user's password and DeviceID through ValidateWebservicePermission. It then
		''' delegates to the instance overload, which checks ValidateRight again on the same
		''' database. If the permission check fails, that status is returned and no file is written.
		''' </summary>
		Public Shared Function CreateAccidentDocument(ConnectionString As String, UnfallID As Integer, Bezeichnung As String, Dateiname As String, PersonalID As Integer, Datum As Date, Base64Stream As String, User As String, Password As String, DeviceID As String) As Database.Insert_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					CreateAccidentDocument = myAccidents.CreateAccidentDocument(UnfallID, Bezeichnung, Dateiname, PersonalID, Datum, Base64Stream, User)
				Else
					CreateAccidentDocument.IsSuccessful = gResult.IsSuccessful
					CreateAccidentDocument.Message = gResult.Message
					CreateAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				CreateAccidentDocument.IsSuccessful = False
				CreateAccidentDocument.Message = ex.Message
				CreateAccidentDocument.MessageID = -1
			Finally
				' Runs on every path, including after an exception. The Database created for this
				' call is disposed only once the instance method has returned its structure.
				db.Dispose()
			End Try
		End Function

		''' <summary>
		''' Overwrites Bezeichnung, PersonalID and Datum of one document row, selected by ID, and
		''' stamps the audit columns. Pfad and the stored file are left unchanged. A Datum equal to
		''' the default Date value is written as NULL through the inline If. Success returns
		''' MessageID 701.
		''' </summary>
		Public Function UpdateAccidentDocument(ID As Integer, Bezeichnung As String, PersonalID As Integer, Datum As Date,
									   User As String) As General_Response
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					Dim sql As String = "UPDATE UnfallDokumente SET Bezeichnung='" & Replace(Bezeichnung, "'", "''") & "', PersonalID='" & PersonalID.ToString & " ', Datum=" & If(Datum = Nothing, "NULL", "'" & Datum.ToString("s") & "'") & ", LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ID=" & ID
					gResult = mydb.ExecuteSQL(sql)
					If (gResult.IsSuccessful) Then
						UpdateAccidentDocument.IsSuccessful = True
						UpdateAccidentDocument.Message = "Accident successfully updated"
						UpdateAccidentDocument.MessageID = 701
					Else
						UpdateAccidentDocument.IsSuccessful = gResult.IsSuccessful
						UpdateAccidentDocument.Message = gResult.Message
						UpdateAccidentDocument.MessageID = gResult.MessageID
					End If
				Else
					UpdateAccidentDocument.IsSuccessful = gResult.IsSuccessful
					UpdateAccidentDocument.Message = gResult.Message
					UpdateAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As SqlException
				UpdateAccidentDocument.IsSuccessful = False
				UpdateAccidentDocument.Message = ex.Message
				UpdateAccidentDocument.MessageID = -2
			Catch ex As Exception
				UpdateAccidentDocument.IsSuccessful = False
				UpdateAccidentDocument.Message = ex.Message
				UpdateAccidentDocument.MessageID = -1
			End Try

		End Function

		''' <summary>
		''' Same web service pattern as the create wrapper. The password and device are validated,
		''' the instance update is called with the same user, and the Database is disposed in
		''' Finally.
		''' </summary>
		Public Shared Function UpdateAccidentDocument(ConnectionString As String, ID As Integer, Bezeichnung As String, PersonalID As Integer, Datum As Date,
									   User As String, Password As String, DeviceID As String) As General_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					UpdateAccidentDocument = myAccidents.UpdateAccidentDocument(ID, Bezeichnung, PersonalID, Datum, User)
				Else
					UpdateAccidentDocument.IsSuccessful = gResult.IsSuccessful
					UpdateAccidentDocument.Message = gResult.Message
					UpdateAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				UpdateAccidentDocument.IsSuccessful = False
				UpdateAccidentDocument.Message = ex.Message
				UpdateAccidentDocument.MessageID = -1
			Finally
				db.Dispose()
			End Try
		End Function

		''' <summary>
		''' Removes only the database row, selected by ID. The file that CreateAccidentDocument
		''' wrote is not touched by this method. Str puts a leading space before non-negative
		''' numbers, so ID 5 yields "WHERE ID= 5", which the SQL accepts. Success returns MessageID
		''' 702.
		''' </summary>
		Public Function DeleteAccidentDocument(ID As Integer, User As String) As General_Response
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					Dim sql As String = "DELETE FROM UnfallDokumente WHERE ID=" & Str(ID)
					gResult = mydb.ExecuteSQL(sql)
					If (gResult.IsSuccessful) Then
						DeleteAccidentDocument.IsSuccessful = True
						DeleteAccidentDocument.Message = "Accident successfully deleted"
						DeleteAccidentDocument.MessageID = 702
					Else
						DeleteAccidentDocument.IsSuccessful = gResult.IsSuccessful
						DeleteAccidentDocument.Message = gResult.Message
						DeleteAccidentDocument.MessageID = gResult.MessageID
					End If
				Else
					DeleteAccidentDocument.IsSuccessful = gResult.IsSuccessful
					DeleteAccidentDocument.Message = gResult.Message
					DeleteAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As SqlException
				DeleteAccidentDocument.IsSuccessful = False
				DeleteAccidentDocument.Message = ex.Message
				DeleteAccidentDocument.MessageID = -2
			Catch ex As Exception
				DeleteAccidentDocument.IsSuccessful = False
				DeleteAccidentDocument.Message = ex.Message
				DeleteAccidentDocument.MessageID = -1
			End Try

		End Function

		''' <summary>
		''' Wrapper for web service callers. The instance delete runs only after the password and
		''' DeviceID check passes, and the Database is disposed in every case.
		''' </summary>
		Public Shared Function DeleteAccidentDocument(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					DeleteAccidentDocument = myAccidents.DeleteAccidentDocument(ID, User)
				Else
					DeleteAccidentDocument.IsSuccessful = gResult.IsSuccessful
					DeleteAccidentDocument.Message = gResult.Message
					DeleteAccidentDocument.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				DeleteAccidentDocument.IsSuccessful = False
				DeleteAccidentDocument.Message = ex.Message
				DeleteAccidentDocument.MessageID = -1
			Finally
				db.Dispose()
			End Try

		End Function

		''' <summary>
		''' Returns a header element followed by one element per document. A positive UnfallID lists
		''' all documents of that accident and ignores ID. Otherwise the single document with the
		''' given ID is selected. FahrerName comes from a LEFT JOIN, so documents without a person
		''' are still returned with an empty PersonalName.
		''' </summary>
		Public Function GetAccidentDocuments(ID As Integer, UnfallID As Integer, NoBase64Stream As Boolean, User As String) As General.Files.Base64File_Response()
			Dim response As General.Files.Base64File_Response()
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response
			Dim dateifunc As General.Files = New General.Files()

			Try
				Dim sql As String
				If UnfallID > 0 Then
					sql = "SELECT UnfallDokumente.*, Personal.FahrerName FROM UnfallDokumente LEFT OUTER JOIN Personal ON UnfallDokumente.PersonalID = Personal.ID WHERE UnfallDokumente.UnfallID=" & Str(UnfallID)
				Else
					sql = "SELECT UnfallDokumente.*, Personal.FahrerName FROM UnfallDokumente LEFT OUTER JOIN Personal ON UnfallDokumente.PersonalID = Personal.ID WHERE UnfallDokumente.ID=" & Str(ID)
				End If
				' The SQL text is built before this check, but no query runs unless the check
				' passes.
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					Dim dt As Data.DataTable = mydb.FillDataTable(sql)
					If (dt.Rows.Count > 0) Then
						' ReDim takes the upper bound, so the array has Count+1 elements. For 3
						' rows, indices 0 to 3 exist. Element 0 is the header with "Rows: 3", and
						' elements 1, 2 and 3 are filled from table rows 0, 1 and 2. Index is set
						' to the array position.
						ReDim response(dt.Rows.Count)
						response(0).IsSuccessful = True
						response(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
						response(0).MessageID = 703
						response(0).Bezeichnung = ""
						response(0).Pfad = ""
						response(0).PersonalName = ""
						response(0).Thumbnail = ""
						response(0).Base64Stream = ""
						For i = 1 To dt.Rows.Count
							response(i).IsSuccessful = True
							response(i).Message = "List successful - Row:" & Str(i)
							response(i).MessageID = 703
							response(i).Index = i
							response(i).Identity = dt.Rows(i - 1)("ID")
							response(i).Bezeichnung = dt.Rows(i - 1)("Bezeichnung").ToString
							response(i).Pfad = dt.Rows(i - 1)("Pfad").ToString
							response(i).PersonalID = dt.Rows(i - 1)("PersonalID")
							response(i).PersonalName = dt.Rows(i - 1)("FahrerName").ToString
							' A NULL Datum leaves the field at the default Date value, while ID
							' and PersonalID are cast directly. A NULL FahrerName becomes ""
							' through ToString.
							If (Not IsDBNull(dt.Rows(i - 1)("Datum"))) Then
								response(i).Datum = dt.Rows(i - 1)("Datum")
							End If
							' A thumbnail is built from the stored path for every row. The full
							' Base64 content is read only when NoBase64Stream is False; otherwise
							' it is set to "", which keeps list responses small.
							response(i).Thumbnail = dateifunc.ThumbnailFromFileToBase64Stream(dt.Rows(i - 1)("Pfad").ToString)
							If (NoBase64Stream = False) Then
								response(i).Base64Stream = dateifunc.ReadFromFileToBase64Stream(dt.Rows(i - 1)("Pfad").ToString)
							Else
								response(i).Base64Stream = ""
							End If
						Next
					Else
						' An empty result is still a success, but it uses MessageID 704 instead of
						' 703. The array has a single element, so callers can check the code
						' rather than the length.
						ReDim response(0)
						response(0).IsSuccessful = True
						response(0).Message = "List successful - No records"
						response(0).MessageID = 704
						response(0).Bezeichnung = ""
						response(0).Pfad = ""
						response(0).PersonalName = ""
						response(0).Thumbnail = ""
						response(0).Base64Stream = ""
					End If
				Else
					ReDim response(0)
					response(0).IsSuccessful = gResult.IsSuccessful
					response(0).Message = gResult.Message
					response(0).MessageID = gResult.MessageID
					response(0).Bezeichnung = ""
					response(0).Pfad = ""
					response(0).PersonalName = ""
					response(0).Thumbnail = ""
					response(0).Base64Stream = ""
				End If
			Catch ex As SqlException
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -2
				response(0).Bezeichnung = ""
				response(0).Pfad = ""
				response(0).PersonalName = ""
				response(0).Thumbnail = ""
				response(0).Base64Stream = ""
			Catch ex As Exception
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -1
				response(0).Bezeichnung = ""
				response(0).Pfad = ""
				response(0).PersonalName = ""
				response(0).Thumbnail = ""
				response(0).Base64Stream = ""
			End Try

			Return response
		End Function

		''' <summary>
		''' Wrapper for the document list. After the password and device check it returns the
		''' instance method's array unchanged. If the check fails or an exception occurs, it returns
		''' a single status element instead.
		''' </summary>
		Public Shared Function GetAccidentDocuments(ConnectionString As String, ID As Integer, UnfallID As Integer, NoBase64Stream As Boolean, User As String, Password As String, DeviceID As String) As General.Files.Base64File_Response()
			Dim response As General.Files.Base64File_Response()
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					response = myAccidents.GetAccidentDocuments(ID, UnfallID, NoBase64Stream, User)
				Else
					ReDim response(0)
					response(0).IsSuccessful = gResult.IsSuccessful
					response(0).Message = gResult.Message
					response(0).MessageID = gResult.MessageID
					response(0).Bezeichnung = ""
					response(0).Pfad = ""
					response(0).PersonalName = ""
					response(0).Base64Stream = ""
				End If
			Catch ex As Exception
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -1
				response(0).Bezeichnung = ""
				response(0).Pfad = ""
				response(0).PersonalName = ""
				response(0).Base64Stream = ""
			Finally
				db.Dispose()
			End Try

			Return response
		End Function

	End Class

End Class
