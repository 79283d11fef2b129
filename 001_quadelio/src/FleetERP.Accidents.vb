Imports System.DirectoryServices.AccountManagement
Imports quadelio.General
Imports Microsoft.Data.SqlClient

Partial Public Class FleetERP

	Partial Public Class Accidents

		Public Function CreateAccident(KFZNr As Integer, Unfallart As String, Bezeichnung As String, FahrerID As Integer, Unfalldatum As Date, Datum As Date, PersonalID As Integer, User As String) As Database.Insert_Response

			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					Dim sqlDatum As String
					' The quote that opens the following PersonalID value is part of sqlDatum.
					' With Datum at its default and PersonalID 7, the statement continues "...,
					' NULL, '7', 'user', ...". With a real date it continues with the quoted "s"
					' value, then ", '7', ...". Both branches produce the same number of values.
					If (Datum = Nothing) Then
						sqlDatum = "NULL, '"
					Else
						sqlDatum = "'" & Datum.ToString("s") & "', '"
					End If
					' Unfallart, Bezeichnung and User have their single quotes doubled. KFZNr,
					' FahrerID and PersonalID go in as quoted numbers. Unfalldatum and the access
					' time use the culture-independent "s" format (yyyy-MM-ddTHH:mm:ss), so the
					' text does not depend on the server's regional settings.
					Dim sql As String = "INSERT INTO UnfallKopf (KFZNr, Unfallart, Bezeichnung, FahrerID, Unfalldatum, Datum, PersonalID, LetzterZugriff_Benutzer, LetzterZugriff_Datum) VALUES ('" & KFZNr & "', '" & Replace(Unfallart, "'", "''") & "', '" & Replace(Bezeichnung, "'", "''") & "', '" & FahrerID.ToString & "', '" & Unfalldatum.ToString("s") & "', " & sqlDatum & PersonalID.ToString & "', '" & Replace(User, "'", "''") & "', '" & Now().ToString("s") & "')"
					gResult = mydb.ExecuteSQL(sql)
					' The reader is read even if the insert failed, but Identity is copied only
					' when gResult reports success. On failure Identity keeps its default.
					Dim dr As Data.OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT @@IDENTITY AS ID")
					dr.Read()
					If (gResult.IsSuccessful) Then CreateAccident.Identity = dr.Item("ID")
					dr.Close()
					If (gResult.IsSuccessful) Then
						CreateAccident.IsSuccessful = True
						CreateAccident.Message = "Accident successfully created"
						CreateAccident.MessageID = 700
					Else
						CreateAccident.IsSuccessful = gResult.IsSuccessful
						CreateAccident.Message = gResult.Message
						CreateAccident.MessageID = gResult.MessageID
					End If
				Else
					CreateAccident.IsSuccessful = gResult.IsSuccessful
					CreateAccident.Message = gResult.Message
					CreateAccident.MessageID = gResult.MessageID
				End If
			Catch ex As SqlException
				CreateAccident.IsSuccessful = False
				CreateAccident.Message = ex.Message
				CreateAccident.MessageID = -2
			Catch ex As Exception
				CreateAccident.IsSuccessful = False
				CreateAccident.Message = ex.Message
				CreateAccident.MessageID = -1
			End Try


		End Function

		''' <summary>
		''' Entry point for web service callers. It opens a Database from ConnectionString,
		''' validates the user's password and DeviceID, and then calls the instance CreateAccident,
		''' which repeats the right check. The Database is disposed in Finally on every path.
		''' </summary>
		Public Shared Function CreateAccident(ConnectionString As String, KFZNr As Integer, Unfallart As String, Bezeichnung As String, FahrerID As Integer, Unfalldatum As Date, Datum As Date, PersonalID As Integer, User As String, Password As String, DeviceID As String) As Database.Insert_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					CreateAccident = myAccidents.CreateAccident(KFZNr, Unfallart, Bezeichnung, FahrerID, Unfalldatum, Datum, PersonalID, User)
				Else
					CreateAccident.IsSuccessful = gResult.IsSuccessful
					CreateAccident.Message = gResult.Message
					CreateAccident.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				CreateAccident.IsSuccessful = False
				CreateAccident.Message = ex.Message
				CreateAccident.MessageID = -1
			Finally
				db.Dispose()
			End Try
		End Function

		''' <summary>
		''' Overwrites every editable column of one UnfallKopf row, selected by ID, in a single
		''' UPDATE statement, together with the audit columns. Every parameter is written, so a
		''' caller that changes one field must still pass the current values of all the others;
		''' otherwise they are overwritten. Success returns MessageID 701, and a failure passes back
		''' the status from ExecuteSQL.
		''' </summary>
		Public Function UpdateAccident(ID As Integer, KFZNr As Integer, Unfallart As String, Bezeichnung As String, FahrerID As Integer, Beschreibung As String, Unfalldatum As Date, Unfallort As String, Land As String, Datum As Date, PersonalID As Integer, Eigenschaden As String, Geschädigter As String,
									   Adresse As String, Ort As String, Postleitzahl As String, Fahrzeug As String, Kennzeichen As String, VersicherungsName As String, VersicherungsNr As String, Telefonnummer As String, Fremdschaden As String, Bemerkung As String, Erledigt As Boolean, Polizeibericht As Boolean, Polizeiberichttext As String, Stillstand As Boolean, Stillstandtext As String, SummeEigenschaden As Double, SummeFremdschaden As Double,
									   User As String) As General_Response
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response
			Dim sqlDatum As String

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If gResult.IsSuccessful Then
					' Only Datum can be cleared: the default Date value becomes an unquoted NULL.
					' Unfalldatum below is always written as a quoted date.
					If (Datum = Nothing) Then
						sqlDatum = "NULL"
					Else
						sqlDatum = "'" & Datum.ToString("s") & "'"
					End If
					' Every text field has its single quotes doubled. The Booleans are
					' concatenated as 'True' or 'False', the same text GetList compares Erledigt
					' against. The Doubles are converted to text with the current culture, and
					' commas are then replaced by dots. For example, 1234.5 under a German culture
					' first becomes "1234,5" and is written as '1234.5'. ID goes in unquoted in
					' the WHERE clause.
					Dim sql As String = "UPDATE UnfallKopf SET KFZNr='" & KFZNr & "', Unfallart='" & Replace(Unfallart, "'", "''") & "', Bezeichnung='" & Replace(Bezeichnung, "'", "''") & "', FahrerID='" & FahrerID.ToString & "', Beschreibung='" & Replace(Beschreibung, "'", "''") & "', Unfalldatum='" & Unfalldatum.ToString("s") & "', Unfallort='" & Replace(Unfallort, "'", "''") & "', Land='" & Replace(Land, "'", "''") & "', Datum=" & sqlDatum & ", PersonalID='" & PersonalID.ToString & " ', Eigenschaden='" & Replace(Eigenschaden, "'", "''") & "', Geschädigter='" & Replace(Geschädigter, "'", "''") & "', Adresse='" & Replace(Adresse, "'", "''") & "', Ort='" & Replace(Ort, "'", "''") & "', Postleitzahl='" & Replace(Postleitzahl, "'", "''") & "', Fahrzeug='" & Replace(Fahrzeug, "'", "''") & "', Kennzeichen='" & Replace(Kennzeichen, "'", "''") & "', VersicherungsName='" & Replace(VersicherungsName, "'", "''") & "', VersicherungsNr='" & Replace(VersicherungsNr, "'", "''") & "', Telefonnummer='" & Replace(Telefonnummer, "'", "''") & "', Fremdschaden='" & Replace(Fremdschaden, "'", "''") & "', Bemerkung='" & Replace(Bemerkung, "'", "''") & "', Erledigt='" & Erledigt & "', Polizeibericht='" & Polizeibericht & "', Polizeiberichttext='" & Replace(Polizeiberichttext, "'", "''") & "', Stillstand='" & Stillstand & "', Stillstandtext='" & Replace(Stillstandtext, "'", "''") & "', SummeEigenschaden='" & Replace(SummeEigenschaden, ",", ".") & "', SummeFremdschaden='" & Replace(SummeFremdschaden, ",", ".") & "', LetzterZugriff_Benutzer='" & Replace(User, "'", "''") & "', LetzterZugriff_Datum='" & Now().ToString("s") & "' WHERE ID=" & ID
					gResult = mydb.ExecuteSQL(sql)
					If gResult.IsSuccessful Then
						UpdateAccident.IsSuccessful = True
						UpdateAccident.Message = "Accident successfully updated"
						UpdateAccident.MessageID = 701
					Else
						UpdateAccident.IsSuccessful = gResult.IsSuccessful
						UpdateAccident.Message = gResult.Message
						UpdateAccident.MessageID = gResult.MessageID
					End If
				Else
					UpdateAccident.IsSuccessful = gResult.IsSuccessful
					UpdateAccident.Message = gResult.Message
					UpdateAccident.MessageID = gResult.MessageID
				End If
			Catch ex As SqlException
				UpdateAccident.IsSuccessful = False
				UpdateAccident.Message = ex.Message
				UpdateAccident.MessageID = -2
			Catch ex As Exception
				UpdateAccident.IsSuccessful = False
				UpdateAccident.Message = ex.Message
				UpdateAccident.MessageID = -1
			End Try

		End Function

		''' <summary>
		''' Wrapper for web service callers. After the password and DeviceID check, it forwards
		''' every accident field unchanged, in the same order, to the instance UpdateAccident,
		''' followed by User. The Database is disposed in Finally.
		''' </summary>
		Public Shared Function UpdateAccident(ConnectionString As String, ID As Integer, KFZNr As Integer, Unfallart As String, Bezeichnung As String, FahrerID As Integer, Beschreibung As String, Unfalldatum As Date, Unfallort As String, Land As String, Datum As Date, PersonalID As Integer, Eigenschaden As String, Geschädigter As String,
									   Adresse As String, Ort As String, Postleitzahl As String, Fahrzeug As String, Kennzeichen As String, VersicherungsName As String, VersicherungsNr As String, Telefonnummer As String, Fremdschaden As String, Bemerkung As String, Erledigt As Boolean, Polizeibericht As Boolean, Polizeiberichttext As String, Stillstand As Boolean, Stillstandtext As String, SummeEigenschaden As Double, SummeFremdschaden As Double,
									   User As String, Password As String, DeviceID As String) As General_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					UpdateAccident = myAccidents.UpdateAccident(ID, KFZNr, Unfallart, Bezeichnung, FahrerID, Beschreibung, Unfalldatum, Unfallort, Land, Datum, PersonalID, Eigenschaden, Geschädigter,
													     Adresse, Ort, Postleitzahl, Fahrzeug, Kennzeichen, VersicherungsName, VersicherungsNr, Telefonnummer, Fremdschaden, Bemerkung, Erledigt, Polizeibericht, Polizeiberichttext, Stillstand, Stillstandtext, SummeEigenschaden, SummeFremdschaden,
													     User)
				Else
					UpdateAccident.IsSuccessful = gResult.IsSuccessful
					UpdateAccident.Message = gResult.Message
					UpdateAccident.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				UpdateAccident.IsSuccessful = False
				UpdateAccident.Message = ex.Message
				UpdateAccident.MessageID = -1
			Finally
				db.Dispose()
			End Try
		End Function

		''' <summary>
		''' Deletes an accident together with its dependent rows. Rows are first removed from
		''' UnfallDokumente, UnfallFreifelder, UnfallFremdrechnung, UnfallWerkstattauftrag and
		''' Fahrzeugkosten by UnfallID, and then the UnfallKopf row is removed by ID. Each statement
		''' runs only if the one before succeeded. The first failure's status is returned and the
		''' later statements are skipped. No transaction is used in this method, so deletions that
		''' already ran stay in effect. Document files on disk are not removed.
		''' </summary>
		Public Function DeleteAccident(ID As Integer, User As String) As General_Response
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response

			Try
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					' Str puts a leading space before a non-negative ID, so ID 42 yields "WHERE
					' UnfallID= 42".
					Dim sql As String = "DELETE FROM UnfallDokumente WHERE UnfallID=" & Str(ID)
					gResult = mydb.ExecuteSQL(sql)
					sql = "DELETE FROM UnfallFreifelder WHERE UnfallID=" & Str(ID)
					If (gResult.IsSuccessful) Then gResult = mydb.ExecuteSQL(sql)
					sql = "DELETE FROM UnfallFremdrechnung WHERE UnfallID=" & Str(ID)
					If (gResult.IsSuccessful) Then gResult = mydb.ExecuteSQL(sql)
					sql = "DELETE FROM UnfallWerkstattauftrag WHERE UnfallID=" & Str(ID)
					If (gResult.IsSuccessful) Then gResult = mydb.ExecuteSQL(sql)
					sql = "DELETE FROM Fahrzeugkosten WHERE UnfallID=" & Str(ID)
					If (gResult.IsSuccessful) Then gResult = mydb.ExecuteSQL(sql)
					' The head row is deleted last, after every table that refers to it by
					' UnfallID has been cleared.
					sql = "DELETE FROM UnfallKopf WHERE ID=" & Str(ID)
					If (gResult.IsSuccessful) Then gResult = mydb.ExecuteSQL(sql)
					If (gResult.IsSuccessful) Then
						DeleteAccident.IsSuccessful = True
						DeleteAccident.Message = "Accident successfully deleted"
						DeleteAccident.MessageID = 702
					Else
						DeleteAccident.IsSuccessful = gResult.IsSuccessful
						DeleteAccident.Message = gResult.Message
						DeleteAccident.MessageID = gResult.MessageID
					End If
				Else
					DeleteAccident.IsSuccessful = gResult.IsSuccessful
					DeleteAccident.Message = gResult.Message
					DeleteAccident.MessageID = gResult.MessageID
				End If
			Catch ex As SqlException
				DeleteAccident.IsSuccessful = False
				DeleteAccident.Message = ex.Message
				DeleteAccident.MessageID = -2
			Catch ex As Exception
				DeleteAccident.IsSuccessful = False
				DeleteAccident.Message = ex.Message
				DeleteAccident.MessageID = -1
			End Try

		End Function

		''' <summary>
		''' Wrapper for web service callers. After the password and device check it calls the
		''' instance DeleteAccident, which runs the cascade above, and it disposes the Database in
		''' Finally.
		''' </summary>
		Public Shared Function DeleteAccident(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As General_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					DeleteAccident = myAccidents.DeleteAccident(ID, User)
				Else
					DeleteAccident.IsSuccessful = gResult.IsSuccessful
					DeleteAccident.Message = gResult.Message
					DeleteAccident.MessageID = gResult.MessageID
				End If
			Catch ex As Exception
				DeleteAccident.IsSuccessful = False
				DeleteAccident.Message = ex.Message
				DeleteAccident.MessageID = -1
			Finally
				db.Dispose()
			End Try

		End Function

		''' <summary>
		''' Lists accident head rows with the vehicle plate, accident type text, driver and
		''' recorder. Fahrzeuge and Unfallart are joined with INNER JOIN, so accidents whose KFZNr
		''' or Unfallart has no matching row are left out. Personal is joined twice with LEFT JOIN:
		''' once for the driver (FahrerID) and once, as Personal_1, for the recording person
		''' (PersonalID). Either may be missing.
		''' </summary>
		Public Function GetList(SortByField As String, User As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0) As Accidents.Accident_Response()
			Dim response As Accidents.Accident_Response()
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response


			Try
				Dim sql As String = "SELECT UnfallKopf.ID, UnfallKopf.KFZNr, Fahrzeuge.Kennzeichen, Unfallart.Unfallart, Unfallart.Bezeichnung AS Unfallartbez, UnfallKopf.Bezeichnung, Personal.ID AS FahrerID, Personal.FahrerNr, Personal.FahrerName, UnfallKopf.Unfalldatum, UnfallKopf.Erledigt, UnfallKopf.Datum, UnfallKopf.PersonalID, Personal_1.FahrerName AS PersonalName FROM Unfallart INNER JOIN (((UnfallKopf INNER JOIN Fahrzeuge ON UnfallKopf.KFZNr = Fahrzeuge.KFZNr) LEFT JOIN Personal ON UnfallKopf.FahrerID = Personal.ID) LEFT JOIN Personal AS Personal_1 ON UnfallKopf.PersonalID = Personal_1.ID) ON Unfallart.Unfallart = UnfallKopf.Unfallart"
				' At most one WHERE clause is added, in this order of priority: ListClosed, then
				' ListOpen, then KFZNr. For example, ListOpen True with KFZNr 12 returns the open
				' accidents of every vehicle, not just vehicle 12. With no option set, all
				' accidents are listed.
				If (ListClosed = True) Then
					sql = sql & " WHERE UnfallKopf.Erledigt='True'"
				ElseIf (ListOpen = True) Then
					sql = sql & " WHERE UnfallKopf.Erledigt='False'"
				ElseIf (KFZNr <> 0) Then
					sql = sql & " WHERE UnfallKopf.KFZNr=" & KFZNr
				End If
				' The result of the right check is kept and tested only after the ORDER BY clause
				' has been appended. The query runs only if the check passed.
				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				' SortByField is never placed into the SQL text; it only selects one of these
				' fixed clauses. Unknown or empty values fall back to ID order. Unfalldatum is the
				' second sort key everywhere except the date sort, which breaks ties by ID.
				Select Case SortByField
					Case "ID"
						sql = sql & " ORDER BY UnfallKopf.ID, UnfallKopf.Unfalldatum"
					Case "KFZNr"
						sql = sql & " ORDER BY UnfallKopf.KFZNr, UnfallKopf.Unfalldatum"
					Case "Kennzeichen"
						sql = sql & " ORDER BY Fahrzeuge.Kennzeichen, UnfallKopf.Unfalldatum"
					Case "Unfallart"
						sql = sql & " ORDER BY UnfallKopf.Unfallart, UnfallKopf.Unfalldatum"
					Case "FahrerName"
						sql = sql & " ORDER BY Personal.FahrerName, UnfallKopf.Unfalldatum"
					' PersonalName here is the alias from the select list, which is the recording
					' person's name from Personal_1.
					Case "PersonalName"
						sql = sql & " ORDER BY PersonalName, UnfallKopf.Unfalldatum"
					Case "Unfalldatum"
						sql = sql & " ORDER BY UnfallKopf.Unfalldatum, UnfallKopf.ID"
					Case "Erledigt"
						sql = sql & " ORDER BY UnfallKopf.Erledigt, UnfallKopf.Unfalldatum"
					Case Else
						sql = sql & " ORDER BY UnfallKopf.ID, UnfallKopf.Unfalldatum"
				End Select
				If (gResult.IsSuccessful) Then
					Dim dt As Data.DataTable = mydb.FillDataTable(sql)
					If (dt.Rows.Count > 0) Then
						' Uses the same layout as the document list: Count+1 elements, a header at
						' index 0 with the row count, and table row i-1 at index i.
						ReDim response(dt.Rows.Count)
						response(0).IsSuccessful = True
						response(0).Message = "List successful - Rows:" & Str(dt.Rows.Count)
						response(0).MessageID = 703
						response(0).Kennzeichen = ""
						response(0).Unfallart = ""
						response(0).Unfallartbez = ""
						response(0).Bezeichnung = ""
						response(0).FahrerNr = ""
						response(0).FahrerName = ""
						response(0).PersonalName = ""
						For i = 1 To dt.Rows.Count
							response(i).IsSuccessful = True
							response(i).Message = "List successful - Row:" & Str(i)
							response(i).MessageID = 703
							response(i).Index = i
							response(i).UnfallID = dt.Rows(i - 1)("ID")
							response(i).KFZNr = dt.Rows(i - 1)("KFZNr")
							response(i).Kennzeichen = dt.Rows(i - 1)("Kennzeichen").ToString
							response(i).Unfallart = dt.Rows(i - 1)("Unfallart").ToString
							response(i).Unfallartbez = dt.Rows(i - 1)("Unfallartbez").ToString
							response(i).Bezeichnung = dt.Rows(i - 1)("Bezeichnung").ToString
							' FahrerID can be NULL because the driver comes from a LEFT JOIN. In
							' that case the field keeps 0. KFZNr, Unfalldatum, Erledigt and
							' PersonalID are cast directly.
							If (Not IsDBNull(dt.Rows(i - 1)("FahrerID"))) Then
								response(i).FahrerID = dt.Rows(i - 1)("FahrerID")
							End If
							response(i).FahrerNr = dt.Rows(i - 1)("FahrerNr").ToString
							response(i).FahrerName = dt.Rows(i - 1)("FahrerName").ToString
							response(i).UnfallDatum = dt.Rows(i - 1)("Unfalldatum")
							response(i).Erledigt = dt.Rows(i - 1)("Erledigt")
							' Datum may be NULL, in which case the field keeps the default Date
							' value.
							If (Not IsDBNull(dt.Rows(i - 1)("Datum"))) Then
								response(i).Datum = dt.Rows(i - 1)("Datum")
							End If
							response(i).PersonalID = dt.Rows(i - 1)("PersonalID")
							response(i).PersonalName = dt.Rows(i - 1)("PersonalName").ToString
						Next
					Else
						' No matching rows is a success with MessageID 704 and a single header
						' element.
						ReDim response(0)
						response(0).IsSuccessful = True
						response(0).Message = "List successful - No records"
						response(0).MessageID = 704
						response(0).Kennzeichen = ""
						response(0).Unfallart = ""
						response(0).Unfallartbez = ""
						response(0).Bezeichnung = ""
						response(0).FahrerNr = ""
						response(0).FahrerName = ""
						response(0).PersonalName = ""
					End If
				Else
					' A failed right check returns one element carrying the registration status.
					' Its string fields are set to "" so they are never Nothing.
					ReDim response(0)
					response(0).IsSuccessful = gResult.IsSuccessful
					response(0).Message = gResult.Message
					response(0).MessageID = gResult.MessageID
					response(0).Kennzeichen = ""
					response(0).Unfallart = ""
					response(0).Unfallartbez = ""
					response(0).Bezeichnung = ""
					response(0).FahrerNr = ""
					response(0).FahrerName = ""
					response(0).PersonalName = ""
				End If
			Catch ex As SqlException
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -2
				response(0).Kennzeichen = ""
				response(0).Unfallart = ""
				response(0).Unfallartbez = ""
				response(0).Bezeichnung = ""
				response(0).FahrerNr = ""
				response(0).FahrerName = ""
				response(0).PersonalName = ""
			Catch ex As Exception
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -1
				response(0).Kennzeichen = ""
				response(0).Unfallart = ""
				response(0).Unfallartbez = ""
				response(0).Bezeichnung = ""
				response(0).FahrerNr = ""
				response(0).FahrerName = ""
				response(0).PersonalName = ""
			End Try

			Return response
		End Function

		''' <summary>
		''' Wrapper for web service callers. The optional filters come after DeviceID and are passed
		''' in the order the instance GetList expects: ListOpen, ListClosed, KFZNr. Filter priority
		''' and sorting are therefore the same as above.
		''' </summary>
		Public Shared Function GetList(ConnectionString As String, SortByField As String, User As String, Password As String, DeviceID As String, Optional ListOpen As Boolean = False, Optional ListClosed As Boolean = False, Optional KFZNr As Integer = 0) As Accidents.Accident_Response()
			Dim response As Accidents.Accident_Response()
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					response = myAccidents.GetList(SortByField, User, ListOpen, ListClosed, KFZNr)
				Else
					ReDim response(0)
					response(0).IsSuccessful = gResult.IsSuccessful
					response(0).Message = gResult.Message
					response(0).MessageID = gResult.MessageID
					response(0).Kennzeichen = ""
					response(0).Unfallart = ""
					response(0).Unfallartbez = ""
					response(0).Bezeichnung = ""
					response(0).FahrerNr = ""
					response(0).FahrerName = ""
					response(0).PersonalName = ""
				End If
			Catch ex As Exception
				ReDim response(0)
				response(0).IsSuccessful = False
				response(0).Message = ex.Message
				response(0).MessageID = -1
				response(0).Kennzeichen = ""
				response(0).Unfallart = ""
				response(0).Unfallartbez = ""
				response(0).Bezeichnung = ""
				response(0).FahrerNr = ""
				response(0).FahrerName = ""
				response(0).PersonalName = ""
			Finally
				db.Dispose()
			End Try

			Return response
		End Function

		''' <summary>
		''' Reads one accident by ID from the database object abfr_unfallbericht and flattens it
		''' into a single AccidentDetail_Response. The response combines vehicle, insurance, driver,
		''' driving licence, customer, accident, damage and free-field data. A found row gives
		''' MessageID 705. No row gives IsSuccessful False with MessageID 706; the list methods, by
		''' contrast, treat an empty result as a success.
		''' </summary>
		Public Function GetDetails(ID As Integer, User As String) As AccidentDetail_Response
			Dim myRegistration As General.Registration = New General.Registration(mydb)
			Dim gResult As General_Response

			Try

				gResult = myRegistration.ValidateRight(User, "frmFahrzeugeDetail")
				If (gResult.IsSuccessful) Then
					' HasRows is checked before Read, and only the first row is used.
					Dim dr As Data.OleDb.OleDbDataReader = mydb.FillSqlDataReader("SELECT * FROM abfr_unfallbericht WHERE ID=" & ID)
					If (dr.HasRows) Then
						dr.Read()

						GetDetails.IsSuccessful = True
						GetDetails.Message = "Data set found for accident" & Str(ID)
						GetDetails.MessageID = 705
						GetDetails.UnfallID = ID
						GetDetails.KFZNr = dr.Item("KFZNr")
						' abfr_unfallbericht supplies columns with the same name from two tables
						' under table-qualified names. "Fahrzeuge.Kennzeichen" and
						' "UnfallKopf.Kennzeichen" become FahrzeugeKennzeichen and
						' UnfallkopfKennzeichen, and VersicherungsNr is split the same way. Some
						' fields are named differently from their columns: Modell is read from
						' "Typ" and Fahrzeugart from "Kostenträger".
						GetDetails.FahrzeugeKennzeichen = dr.Item("Fahrzeuge.Kennzeichen").ToString
						GetDetails.Hersteller = dr.Item("Hersteller").ToString
						GetDetails.Modell = dr.Item("Typ").ToString
						GetDetails.FahrgestellNr = dr.Item("FahrgestellNr").ToString
						GetDetails.Fahrzeugart = dr.Item("Kostenträger").ToString
						GetDetails.VersicherungsGesellschaft = dr.Item("VersicherungsGesellschaft").ToString
						GetDetails.VersicherungsNr = dr.Item("Fahrzeuge.VersicherungsNr").ToString
						GetDetails.Unfallart = dr.Item("Unfallart").ToString
						GetDetails.Unfallartbez = dr.Item("Unfallartbez").ToString
						GetDetails.Bezeichnung = dr.Item("Bezeichnung").ToString
						' FahrerID, KFZNr, Erledigt, Polizeibericht and Stillstand are assigned
						' directly without a DBNull check. A NULL in any of them raises a cast
						' exception, which the general Catch returns as MessageID -1.
						GetDetails.FahrerID = dr.Item("FahrerID")
						GetDetails.FahrerNr = dr.Item("FahrerNr").ToString
						GetDetails.FahrerName = dr.Item("FahrerName").ToString
						GetDetails.FahrerAdresse = dr.Item("FahrerAdresse").ToString
						GetDetails.FahrerPostleitzahl = dr.Item("FahrerPostleitzahl").ToString
						GetDetails.FahrerOrt = dr.Item("FahrerOrt").ToString
						GetDetails.FahrerTelefonPrivat = dr.Item("FahrerTelefonPrivat").ToString
						GetDetails.FahrerTelefonBeruflich = dr.Item("FahrerTelefonBeruflich").ToString
						GetDetails.FahrerTelefonMobil = dr.Item("FahrerTelefonMobil").ToString
						GetDetails.FahrerEmailAdresse = dr.Item("FahrerEmailAdresse").ToString
						' Nullable dates and the licence ID are copied only when present.
						' Otherwise they keep the default DateTime or 0, which is how a caller
						' recognises a missing value.
						If (Not IsDBNull(dr.Item("FahrerGeburtsdatum"))) Then
							GetDetails.FahrerGeburtsdatum = dr.Item("FahrerGeburtsdatum")
						End If
						If (Not IsDBNull(dr.Item("FahrerFührerscheinID"))) Then
							GetDetails.FahrerFührerscheinID = dr.Item("FahrerFührerscheinID")
						End If
						GetDetails.FahrerFührerscheinnummer = dr.Item("FahrerFührerscheinnummer").ToString
						If (Not IsDBNull(dr.Item("FahrerFührerscheinAusstellungsdatum"))) Then
							GetDetails.FahrerFührerscheinAusstellungsdatum = dr.Item("FahrerFührerscheinAusstellungsdatum")
						End If
						If (Not IsDBNull(dr.Item("FahrerFührerscheinAblaufdatum"))) Then
							GetDetails.FahrerFührerscheinAblaufdatum = dr.Item("FahrerFührerscheinAblaufdatum")
						End If
						GetDetails.FahrerFührerscheinAusstellungsbehörde = dr.Item("FahrerFührerscheinAusstellungsbehörde").ToString
						If (Not IsDBNull(dr.Item("FahrerFührerscheinAusgabedatum"))) Then
							GetDetails.FahrerFührerscheinAusgabedatum = dr.Item("FahrerFührerscheinAusgabedatum")
						End If
						GetDetails.FahrerFührerscheinnummerZ = dr.Item("FahrerFührerscheinnummerZ").ToString
						If (Not IsDBNull(dr.Item("FahrerFührerscheinDatumZ"))) Then
							GetDetails.FahrerFührerscheinDatumZ = dr.Item("FahrerFührerscheinDatumZ")
						End If
						GetDetails.FahrerFührerscheinklassenZ = dr.Item("FahrerFührerscheinklassenZ").ToString
						GetDetails.KundeFirma = dr.Item("KundeFirma").ToString
						GetDetails.KundeRechnungsadresse = dr.Item("KundeRechnungsadresse").ToString
						GetDetails.KundeOrt = dr.Item("KundeOrt").ToString
						GetDetails.KundePostleitzahl = dr.Item("KundePostleitzahl").ToString
						GetDetails.KundeTelefonnummer = dr.Item("KundeTelefonnummer").ToString
						GetDetails.KundeFaxnummer = dr.Item("KundeFaxnummer").ToString
						GetDetails.KundeUStIdNr = dr.Item("KundeUStIdNr").ToString
						GetDetails.KundeSWIFT = dr.Item("KundeSWIFT").ToString
						GetDetails.KundeIBAN = dr.Item("KundeIBAN").ToString
						GetDetails.KundeKontonummer = dr.Item("KundeKontonummer").ToString
						GetDetails.Beschreibung = dr.Item("Beschreibung").ToString
						' UnfallDatum is guarded here as well, even though CreateAccident always
						' writes it.
						If (Not IsDBNull(dr.Item("UnfallDatum"))) Then
							GetDetails.UnfallDatum = dr.Item("UnfallDatum")
						End If
						GetDetails.Unfallort = dr.Item("Unfallort").ToString
						GetDetails.Land = dr.Item("Land").ToString
						GetDetails.Eigenschaden = dr.Item("Eigenschaden").ToString
						GetDetails.Geschädigter = dr.Item("Geschädigter").ToString
						GetDetails.Adresse = dr.Item("Adresse").ToString
						GetDetails.Postleitzahl = dr.Item("Postleitzahl").ToString
						GetDetails.Ort = dr.Item("Ort").ToString
						GetDetails.Fahrzeug = dr.Item("Fahrzeug").ToString
						GetDetails.UnfallkopfKennzeichen = dr.Item("UnfallKopf.Kennzeichen").ToString
						GetDetails.VersicherungsName = dr.Item("VersicherungsName").ToString
						GetDetails.UnfallkopfVersicherungsNr = dr.Item("UnfallKopf.VersicherungsNr").ToString
						GetDetails.Telefonnummer = dr.Item("Telefonnummer").ToString
						GetDetails.Fremdschaden = dr.Item("Fremdschaden").ToString
						GetDetails.Bemerkung = dr.Item("Bemerkung").ToString
						GetDetails.Erledigt = dr.Item("Erledigt")
						If (Not IsDBNull(dr.Item("Datum"))) Then
							GetDetails.Datum = dr.Item("Datum")
						End If
						GetDetails.Polizeibericht = dr.Item("Polizeibericht")
						GetDetails.PolizeiberichtText = dr.Item("PolizeiberichtText").ToString
						GetDetails.Stillstand = dr.Item("Stillstand")
						GetDetails.StillstandText = dr.Item("StillstandText").ToString
						' A NULL sum leaves the Double at 0, so a missing amount and a zero amount
						' look the same to the caller.
						If (Not IsDBNull(dr.Item("SummeEigenschaden"))) Then
							GetDetails.SummeEigenschaden = dr.Item("SummeEigenschaden")
						End If
						If (Not IsDBNull(dr.Item("SummeFremdschaden"))) Then
							GetDetails.SummeFremdschaden = dr.Item("SummeFremdschaden")
						End If
						GetDetails.Erfasser = dr.Item("Erfasser").ToString
						' Free fields 0 to 19 are text. ToString turns a NULL into "", so these
						' fields are never Nothing on the found path.
						GetDetails.Freifeld0 = dr.Item("Freifeld0").ToString
						GetDetails.Freifeld1 = dr.Item("Freifeld1").ToString
						GetDetails.Freifeld2 = dr.Item("Freifeld2").ToString
						GetDetails.Freifeld3 = dr.Item("Freifeld3").ToString
						GetDetails.Freifeld4 = dr.Item("Freifeld4").ToString
						GetDetails.Freifeld5 = dr.Item("Freifeld5").ToString
						GetDetails.Freifeld6 = dr.Item("Freifeld6").ToString
						GetDetails.Freifeld7 = dr.Item("Freifeld7").ToString
						GetDetails.Freifeld8 = dr.Item("Freifeld8").ToString
						GetDetails.Freifeld9 = dr.Item("Freifeld9").ToString
						GetDetails.Freifeld10 = dr.Item("Freifeld10").ToString
						GetDetails.Freifeld11 = dr.Item("Freifeld11").ToString
						GetDetails.Freifeld12 = dr.Item("Freifeld12").ToString
						GetDetails.Freifeld13 = dr.Item("Freifeld13").ToString
						GetDetails.Freifeld14 = dr.Item("Freifeld14").ToString
						GetDetails.Freifeld15 = dr.Item("Freifeld15").ToString
						GetDetails.Freifeld16 = dr.Item("Freifeld16").ToString
						GetDetails.Freifeld17 = dr.Item("Freifeld17").ToString
						GetDetails.Freifeld18 = dr.Item("Freifeld18").ToString
						GetDetails.Freifeld19 = dr.Item("Freifeld19").ToString
						' Free fields 20 to 24 are dates and 25 to 29 are Booleans, matching the
						' types in the structure. On NULL they keep the default DateTime or False,
						' so a NULL flag cannot be told apart from False.
						If (Not IsDBNull(dr.Item("Freifeld20"))) Then
							GetDetails.Freifeld20 = dr.Item("Freifeld20")
						End If
						If (Not IsDBNull(dr.Item("Freifeld21"))) Then
							GetDetails.Freifeld21 = dr.Item("Freifeld21")
						End If
						If (Not IsDBNull(dr.Item("Freifeld22"))) Then
							GetDetails.Freifeld22 = dr.Item("Freifeld22")
						End If
						If (Not IsDBNull(dr.Item("Freifeld23"))) Then
							GetDetails.Freifeld23 = dr.Item("Freifeld23")
						End If
						If (Not IsDBNull(dr.Item("Freifeld24"))) Then
							GetDetails.Freifeld24 = dr.Item("Freifeld24")
						End If
						If (Not IsDBNull(dr.Item("Freifeld25"))) Then
							GetDetails.Freifeld25 = dr.Item("Freifeld25")
						End If
						If (Not IsDBNull(dr.Item("Freifeld26"))) Then
							GetDetails.Freifeld26 = dr.Item("Freifeld26")
						End If
						If (Not IsDBNull(dr.Item("Freifeld27"))) Then
							GetDetails.Freifeld27 = dr.Item("Freifeld27")
						End If
						If (Not IsDBNull(dr.Item("Freifeld28"))) Then
							GetDetails.Freifeld28 = dr.Item("Freifeld28")
						End If
						If (Not IsDBNull(dr.Item("Freifeld29"))) Then
							GetDetails.Freifeld29 = dr.Item("Freifeld29")
						End If

					Else
						' Str adds a leading space, so ID 42 gives the message "No data set found
						' for accident 42". The same applies to the success message above.
						GetDetails.IsSuccessful = False
						GetDetails.Message = "No data set found for accident" & Str(ID)
						GetDetails.MessageID = 706
						' Only the string fields are reset to "". UnfallID, the numbers, dates and
						' Booleans keep their structure defaults.
						GetDetails.FahrzeugeKennzeichen = ""
						GetDetails.Hersteller = ""
						GetDetails.Modell = ""
						GetDetails.FahrgestellNr = ""
						GetDetails.Fahrzeugart = ""
						GetDetails.VersicherungsGesellschaft = ""
						GetDetails.VersicherungsNr = ""
						GetDetails.Unfallart = ""
						GetDetails.Unfallartbez = ""
						GetDetails.Bezeichnung = ""
						GetDetails.FahrerNr = ""
						GetDetails.FahrerName = ""
						GetDetails.FahrerAdresse = ""
						GetDetails.FahrerPostleitzahl = ""
						GetDetails.FahrerOrt = ""
						GetDetails.FahrerTelefonPrivat = ""
						GetDetails.FahrerTelefonBeruflich = ""
						GetDetails.FahrerTelefonMobil = ""
						GetDetails.FahrerEmailAdresse = ""
						GetDetails.FahrerFührerscheinnummer = ""
						GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
						GetDetails.FahrerFührerscheinnummerZ = ""
						GetDetails.FahrerFührerscheinklassenZ = ""
						GetDetails.KundeFirma = ""
						GetDetails.KundeRechnungsadresse = ""
						GetDetails.KundeOrt = ""
						GetDetails.KundePostleitzahl = ""
						GetDetails.KundeTelefonnummer = ""
						GetDetails.KundeFaxnummer = ""
						GetDetails.KundeUStIdNr = ""
						GetDetails.KundeSWIFT = ""
						GetDetails.KundeIBAN = ""
						GetDetails.KundeKontonummer = ""
						GetDetails.Beschreibung = ""
						GetDetails.Unfallort = ""
						GetDetails.Land = ""
						GetDetails.Eigenschaden = ""
						GetDetails.Geschädigter = ""
						GetDetails.Adresse = ""
						GetDetails.Postleitzahl = ""
						GetDetails.Ort = ""
						GetDetails.Fahrzeug = ""
						GetDetails.UnfallkopfKennzeichen = ""
						GetDetails.VersicherungsName = ""
						GetDetails.UnfallkopfVersicherungsNr = ""
						GetDetails.Telefonnummer = ""
						GetDetails.Fremdschaden = ""
						GetDetails.Bemerkung = ""
						GetDetails.PolizeiberichtText = ""
						GetDetails.StillstandText = ""
						GetDetails.Erfasser = ""
						GetDetails.Freifeld0 = ""
						GetDetails.Freifeld1 = ""
						GetDetails.Freifeld2 = ""
						GetDetails.Freifeld3 = ""
						GetDetails.Freifeld4 = ""
						GetDetails.Freifeld5 = ""
						GetDetails.Freifeld6 = ""
						GetDetails.Freifeld7 = ""
						GetDetails.Freifeld8 = ""
						GetDetails.Freifeld9 = ""
						GetDetails.Freifeld10 = ""
						GetDetails.Freifeld11 = ""
						GetDetails.Freifeld12 = ""
						GetDetails.Freifeld13 = ""
						GetDetails.Freifeld14 = ""
						GetDetails.Freifeld15 = ""
						GetDetails.Freifeld16 = ""
						GetDetails.Freifeld17 = ""
						GetDetails.Freifeld18 = ""
						GetDetails.Freifeld19 = ""
					End If
					' The reader is closed on both the found and the not-found path before the
					' structure is returned.
					dr.Close()
				Else
					' A failed right check returns the registration status with every string field
					' set to "", and no query runs.
					GetDetails.IsSuccessful = gResult.IsSuccessful
					GetDetails.Message = gResult.Message
					GetDetails.MessageID = gResult.MessageID
					GetDetails.FahrzeugeKennzeichen = ""
					GetDetails.Hersteller = ""
					GetDetails.Modell = ""
					GetDetails.FahrgestellNr = ""
					GetDetails.Fahrzeugart = ""
					GetDetails.VersicherungsGesellschaft = ""
					GetDetails.VersicherungsNr = ""
					GetDetails.Unfallart = ""
					GetDetails.Unfallartbez = ""
					GetDetails.Bezeichnung = ""
					GetDetails.FahrerNr = ""
					GetDetails.FahrerName = ""
					GetDetails.FahrerAdresse = ""
					GetDetails.FahrerPostleitzahl = ""
					GetDetails.FahrerOrt = ""
					GetDetails.FahrerTelefonPrivat = ""
					GetDetails.FahrerTelefonBeruflich = ""
					GetDetails.FahrerTelefonMobil = ""
					GetDetails.FahrerEmailAdresse = ""
					GetDetails.FahrerFührerscheinnummer = ""
					GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
					GetDetails.FahrerFührerscheinnummerZ = ""
					GetDetails.FahrerFührerscheinklassenZ = ""
					GetDetails.KundeFirma = ""
					GetDetails.KundeRechnungsadresse = ""
					GetDetails.KundeOrt = ""
					GetDetails.KundePostleitzahl = ""
					GetDetails.KundeTelefonnummer = ""
					GetDetails.KundeFaxnummer = ""
					GetDetails.KundeUStIdNr = ""
					GetDetails.KundeSWIFT = ""
					GetDetails.KundeIBAN = ""
					GetDetails.KundeKontonummer = ""
					GetDetails.Beschreibung = ""
					GetDetails.Unfallort = ""
					GetDetails.Land = ""
					GetDetails.Eigenschaden = ""
					GetDetails.Geschädigter = ""
					GetDetails.Adresse = ""
					GetDetails.Postleitzahl = ""
					GetDetails.Ort = ""
					GetDetails.Fahrzeug = ""
					GetDetails.UnfallkopfKennzeichen = ""
					GetDetails.VersicherungsName = ""
					GetDetails.UnfallkopfVersicherungsNr = ""
					GetDetails.Telefonnummer = ""
					GetDetails.Fremdschaden = ""
					GetDetails.Bemerkung = ""
					GetDetails.PolizeiberichtText = ""
					GetDetails.StillstandText = ""
					GetDetails.Erfasser = ""
					GetDetails.Freifeld0 = ""
					GetDetails.Freifeld1 = ""
					GetDetails.Freifeld2 = ""
					GetDetails.Freifeld3 = ""
					GetDetails.Freifeld4 = ""
					GetDetails.Freifeld5 = ""
					GetDetails.Freifeld6 = ""
					GetDetails.Freifeld7 = ""
					GetDetails.Freifeld8 = ""
					GetDetails.Freifeld9 = ""
					GetDetails.Freifeld10 = ""
					GetDetails.Freifeld11 = ""
					GetDetails.Freifeld12 = ""
					GetDetails.Freifeld13 = ""
					GetDetails.Freifeld14 = ""
					GetDetails.Freifeld15 = ""
					GetDetails.Freifeld16 = ""
					GetDetails.Freifeld17 = ""
					GetDetails.Freifeld18 = ""
					GetDetails.Freifeld19 = ""
				End If
			Catch ex As SqlException
				GetDetails.IsSuccessful = False
				GetDetails.Message = ex.Message
				GetDetails.MessageID = -2
				GetDetails.FahrzeugeKennzeichen = ""
				GetDetails.Hersteller = ""
				GetDetails.Modell = ""
				GetDetails.FahrgestellNr = ""
				GetDetails.Fahrzeugart = ""
				GetDetails.VersicherungsGesellschaft = ""
				GetDetails.VersicherungsNr = ""
				GetDetails.Unfallart = ""
				GetDetails.Unfallartbez = ""
				GetDetails.Bezeichnung = ""
				GetDetails.FahrerNr = ""
				GetDetails.FahrerName = ""
				GetDetails.FahrerAdresse = ""
				GetDetails.FahrerPostleitzahl = ""
				GetDetails.FahrerOrt = ""
				GetDetails.FahrerTelefonPrivat = ""
				GetDetails.FahrerTelefonBeruflich = ""
				GetDetails.FahrerTelefonMobil = ""
				GetDetails.FahrerEmailAdresse = ""
				GetDetails.FahrerFührerscheinnummer = ""
				GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
				GetDetails.FahrerFührerscheinnummerZ = ""
				GetDetails.FahrerFührerscheinklassenZ = ""
				GetDetails.KundeFirma = ""
				GetDetails.KundeRechnungsadresse = ""
				GetDetails.KundeOrt = ""
				GetDetails.KundePostleitzahl = ""
				GetDetails.KundeTelefonnummer = ""
				GetDetails.KundeFaxnummer = ""
				GetDetails.KundeUStIdNr = ""
				GetDetails.KundeSWIFT = ""
				GetDetails.KundeIBAN = ""
				GetDetails.KundeKontonummer = ""
				GetDetails.Beschreibung = ""
				GetDetails.Unfallort = ""
				GetDetails.Land = ""
				GetDetails.Eigenschaden = ""
				GetDetails.Geschädigter = ""
				GetDetails.Adresse = ""
				GetDetails.Postleitzahl = ""
				GetDetails.Ort = ""
				GetDetails.Fahrzeug = ""
				GetDetails.UnfallkopfKennzeichen = ""
				GetDetails.VersicherungsName = ""
				GetDetails.UnfallkopfVersicherungsNr = ""
				GetDetails.Telefonnummer = ""
				GetDetails.Fremdschaden = ""
				GetDetails.Bemerkung = ""
				GetDetails.PolizeiberichtText = ""
				GetDetails.StillstandText = ""
				GetDetails.Erfasser = ""
				GetDetails.Freifeld0 = ""
				GetDetails.Freifeld1 = ""
				GetDetails.Freifeld2 = ""
				GetDetails.Freifeld3 = ""
				GetDetails.Freifeld4 = ""
				GetDetails.Freifeld5 = ""
				GetDetails.Freifeld6 = ""
				GetDetails.Freifeld7 = ""
				GetDetails.Freifeld8 = ""
				GetDetails.Freifeld9 = ""
				GetDetails.Freifeld10 = ""
				GetDetails.Freifeld11 = ""
				GetDetails.Freifeld12 = ""
				GetDetails.Freifeld13 = ""
				GetDetails.Freifeld14 = ""
				GetDetails.Freifeld15 = ""
				GetDetails.Freifeld16 = ""
				GetDetails.Freifeld17 = ""
				GetDetails.Freifeld18 = ""
				GetDetails.Freifeld19 = ""
			Catch ex As Exception
				GetDetails.IsSuccessful = False
				GetDetails.Message = ex.Message
				GetDetails.MessageID = -1
				GetDetails.FahrzeugeKennzeichen = ""
				GetDetails.Hersteller = ""
				GetDetails.Modell = ""
				GetDetails.FahrgestellNr = ""
				GetDetails.Fahrzeugart = ""
				GetDetails.VersicherungsGesellschaft = ""
				GetDetails.VersicherungsNr = ""
				GetDetails.Unfallart = ""
				GetDetails.Unfallartbez = ""
				GetDetails.Bezeichnung = ""
				GetDetails.FahrerNr = ""
				GetDetails.FahrerName = ""
				GetDetails.FahrerAdresse = ""
				GetDetails.FahrerPostleitzahl = ""
				GetDetails.FahrerOrt = ""
				GetDetails.FahrerTelefonPrivat = ""
				GetDetails.FahrerTelefonBeruflich = ""
				GetDetails.FahrerTelefonMobil = ""
				GetDetails.FahrerEmailAdresse = ""
				GetDetails.FahrerFührerscheinnummer = ""
				GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
				GetDetails.FahrerFührerscheinnummerZ = ""
				GetDetails.FahrerFührerscheinklassenZ = ""
				GetDetails.KundeFirma = ""
				GetDetails.KundeRechnungsadresse = ""
				GetDetails.KundeOrt = ""
				GetDetails.KundePostleitzahl = ""
				GetDetails.KundeTelefonnummer = ""
				GetDetails.KundeFaxnummer = ""
				GetDetails.KundeUStIdNr = ""
				GetDetails.KundeSWIFT = ""
				GetDetails.KundeIBAN = ""
				GetDetails.KundeKontonummer = ""
				GetDetails.Beschreibung = ""
				GetDetails.Unfallort = ""
				GetDetails.Land = ""
				GetDetails.Eigenschaden = ""
				GetDetails.Geschädigter = ""
				GetDetails.Adresse = ""
				GetDetails.Postleitzahl = ""
				GetDetails.Ort = ""
				GetDetails.Fahrzeug = ""
				GetDetails.UnfallkopfKennzeichen = ""
				GetDetails.VersicherungsName = ""
				GetDetails.UnfallkopfVersicherungsNr = ""
				GetDetails.Telefonnummer = ""
				GetDetails.Fremdschaden = ""
				GetDetails.Bemerkung = ""
				GetDetails.PolizeiberichtText = ""
				GetDetails.StillstandText = ""
				GetDetails.Erfasser = ""
				GetDetails.Freifeld0 = ""
				GetDetails.Freifeld1 = ""
				GetDetails.Freifeld2 = ""
				GetDetails.Freifeld3 = ""
				GetDetails.Freifeld4 = ""
				GetDetails.Freifeld5 = ""
				GetDetails.Freifeld6 = ""
				GetDetails.Freifeld7 = ""
				GetDetails.Freifeld8 = ""
				GetDetails.Freifeld9 = ""
				GetDetails.Freifeld10 = ""
				GetDetails.Freifeld11 = ""
				GetDetails.Freifeld12 = ""
				GetDetails.Freifeld13 = ""
				GetDetails.Freifeld14 = ""
				GetDetails.Freifeld15 = ""
				GetDetails.Freifeld16 = ""
				GetDetails.Freifeld17 = ""
				GetDetails.Freifeld18 = ""
				GetDetails.Freifeld19 = ""
			End Try

		End Function

		''' <summary>
		''' Wrapper for web service callers. After ValidateWebservicePermission passes, it returns
		''' the instance GetDetails result unchanged. If the check fails, it returns that status
		''' with all string fields set to "".
		''' </summary>
		Public Shared Function GetDetails(ConnectionString As String, ID As Integer, User As String, Password As String, DeviceID As String) As Accidents.AccidentDetail_Response
			Dim db As Database = New Database(ConnectionString)
			Dim myRegistration As General.Registration = New General.Registration(db)
			Dim gResult As General_Response
			Dim myAccidents As FleetERP.Accidents = New FleetERP.Accidents(db)

			Try
				gResult = myRegistration.ValidateWebservicePermission(User, Password, "frmFahrzeugeDetail", DeviceID)
				If (gResult.IsSuccessful) Then
					GetDetails = myAccidents.GetDetails(ID, User)
				Else
					GetDetails.IsSuccessful = gResult.IsSuccessful
					GetDetails.Message = gResult.Message
					GetDetails.MessageID = gResult.MessageID
					GetDetails.FahrzeugeKennzeichen = ""
					GetDetails.Hersteller = ""
					GetDetails.Modell = ""
					GetDetails.FahrgestellNr = ""
					GetDetails.Fahrzeugart = ""
					GetDetails.VersicherungsGesellschaft = ""
					GetDetails.VersicherungsNr = ""
					GetDetails.Unfallart = ""
					GetDetails.Unfallartbez = ""
					GetDetails.Bezeichnung = ""
					GetDetails.FahrerNr = ""
					GetDetails.FahrerName = ""
					GetDetails.FahrerAdresse = ""
					GetDetails.FahrerPostleitzahl = ""
					GetDetails.FahrerOrt = ""
					GetDetails.FahrerTelefonPrivat = ""
					GetDetails.FahrerTelefonBeruflich = ""
					GetDetails.FahrerTelefonMobil = ""
					GetDetails.FahrerEmailAdresse = ""
					GetDetails.FahrerFührerscheinnummer = ""
					GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
					GetDetails.FahrerFührerscheinnummerZ = ""
					GetDetails.FahrerFührerscheinklassenZ = ""
					GetDetails.KundeFirma = ""
					GetDetails.KundeRechnungsadresse = ""
					GetDetails.KundeOrt = ""
					GetDetails.KundePostleitzahl = ""
					GetDetails.KundeTelefonnummer = ""
					GetDetails.KundeFaxnummer = ""
					GetDetails.KundeUStIdNr = ""
					GetDetails.KundeSWIFT = ""
					GetDetails.KundeIBAN = ""
					GetDetails.KundeKontonummer = ""
					GetDetails.Beschreibung = ""
					GetDetails.Unfallort = ""
					GetDetails.Land = ""
					GetDetails.Eigenschaden = ""
					GetDetails.Geschädigter = ""
					GetDetails.Adresse = ""
					GetDetails.Postleitzahl = ""
					GetDetails.Ort = ""
					GetDetails.Fahrzeug = ""
					GetDetails.UnfallkopfKennzeichen = ""
					GetDetails.VersicherungsName = ""
					GetDetails.UnfallkopfVersicherungsNr = ""
					GetDetails.Telefonnummer = ""
					GetDetails.Fremdschaden = ""
					GetDetails.Bemerkung = ""
					GetDetails.PolizeiberichtText = ""
					GetDetails.StillstandText = ""
					GetDetails.Erfasser = ""
					GetDetails.Freifeld0 = ""
					GetDetails.Freifeld1 = ""
					GetDetails.Freifeld2 = ""
					GetDetails.Freifeld3 = ""
					GetDetails.Freifeld4 = ""
					GetDetails.Freifeld5 = ""
					GetDetails.Freifeld6 = ""
					GetDetails.Freifeld7 = ""
					GetDetails.Freifeld8 = ""
					GetDetails.Freifeld9 = ""
					GetDetails.Freifeld10 = ""
					GetDetails.Freifeld11 = ""
					GetDetails.Freifeld12 = ""
					GetDetails.Freifeld13 = ""
					GetDetails.Freifeld14 = ""
					GetDetails.Freifeld15 = ""
					GetDetails.Freifeld16 = ""
					GetDetails.Freifeld17 = ""
					GetDetails.Freifeld18 = ""
					GetDetails.Freifeld19 = ""
				End If
			Catch ex As Exception
				' Exceptions raised in the wrapper itself, such as while opening the Database or
				' validating, come back as MessageID -1. Exceptions inside GetDetails are already
				' handled there.
				GetDetails.IsSuccessful = False
				GetDetails.Message = ex.Message
				GetDetails.MessageID = -1
				GetDetails.FahrzeugeKennzeichen = ""
				GetDetails.Hersteller = ""
				GetDetails.Modell = ""
				GetDetails.FahrgestellNr = ""
				GetDetails.Fahrzeugart = ""
				GetDetails.VersicherungsGesellschaft = ""
				GetDetails.VersicherungsNr = ""
				GetDetails.Unfallart = ""
				GetDetails.Unfallartbez = ""
				GetDetails.Bezeichnung = ""
				GetDetails.FahrerNr = ""
				GetDetails.FahrerName = ""
				GetDetails.FahrerAdresse = ""
				GetDetails.FahrerPostleitzahl = ""
				GetDetails.FahrerOrt = ""
				GetDetails.FahrerTelefonPrivat = ""
				GetDetails.FahrerTelefonBeruflich = ""
				GetDetails.FahrerTelefonMobil = ""
				GetDetails.FahrerEmailAdresse = ""
				GetDetails.FahrerFührerscheinnummer = ""
				GetDetails.FahrerFührerscheinAusstellungsbehörde = ""
				GetDetails.FahrerFührerscheinnummerZ = ""
				GetDetails.FahrerFührerscheinklassenZ = ""
				GetDetails.KundeFirma = ""
				GetDetails.KundeRechnungsadresse = ""
				GetDetails.KundeOrt = ""
				GetDetails.KundePostleitzahl = ""
				GetDetails.KundeTelefonnummer = ""
				GetDetails.KundeFaxnummer = ""
				GetDetails.KundeUStIdNr = ""
				GetDetails.KundeSWIFT = ""
				GetDetails.KundeIBAN = ""
				GetDetails.KundeKontonummer = ""
				GetDetails.Beschreibung = ""
				GetDetails.Unfallort = ""
				GetDetails.Land = ""
				GetDetails.Eigenschaden = ""
				GetDetails.Geschädigter = ""
				GetDetails.Adresse = ""
				GetDetails.Postleitzahl = ""
				GetDetails.Ort = ""
				GetDetails.Fahrzeug = ""
				GetDetails.UnfallkopfKennzeichen = ""
				GetDetails.VersicherungsName = ""
				GetDetails.UnfallkopfVersicherungsNr = ""
				GetDetails.Telefonnummer = ""
				GetDetails.Fremdschaden = ""
				GetDetails.Bemerkung = ""
				GetDetails.PolizeiberichtText = ""
				GetDetails.StillstandText = ""
				GetDetails.Erfasser = ""
				GetDetails.Freifeld0 = ""
				GetDetails.Freifeld1 = ""
				GetDetails.Freifeld2 = ""
				GetDetails.Freifeld3 = ""
				GetDetails.Freifeld4 = ""
				GetDetails.Freifeld5 = ""
				GetDetails.Freifeld6 = ""
				GetDetails.Freifeld7 = ""
				GetDetails.Freifeld8 = ""
				GetDetails.Freifeld9 = ""
				GetDetails.Freifeld10 = ""
				GetDetails.Freifeld11 = ""
				GetDetails.Freifeld12 = ""
				GetDetails.Freifeld13 = ""
				GetDetails.Freifeld14 = ""
				GetDetails.Freifeld15 = ""
				GetDetails.Freifeld16 = ""
				GetDetails.Freifeld17 = ""
				GetDetails.Freifeld18 = ""
				GetDetails.Freifeld19 = ""
			Finally
				' Runs after the instance call has filled the structure, and also on every failure
				' path.
				db.Dispose()
			End Try

		End Function

		''' <summary>
		''' Flat value type returned by GetDetails. It is copied by value, so the function's return
		''' variable can be filled field by field. IsSuccessful, Message and MessageID carry the
		''' status; the rest mirrors the columns of abfr_unfallbericht.
		''' </summary>
		Public Structure AccidentDetail_Response
			Public IsSuccessful As Boolean
			Public Message As String
			Public MessageID As Integer

			Public Index As Integer
			Public UnfallID As Integer
			Public KFZNr As Integer
			''' <summary>
			''' Plate and insurance number of the vehicle master row, as opposed to
			''' UnfallkopfKennzeichen and UnfallkopfVersicherungsNr, which come from the accident
			''' head row.
			''' </summary>
			Public FahrzeugeKennzeichen As String
			Public Hersteller As String
			Public Modell As String
			Public FahrgestellNr As String
			Public Fahrzeugart As String
			Public VersicherungsGesellschaft As String
			Public VersicherungsNr As String
			Public Unfallart As String
			Public Unfallartbez As String
			Public Bezeichnung As String
			''' <summary>
			''' Filled by a direct cast, so it holds the driver ID only when the row has one.
			''' </summary>
			Public FahrerID As Integer
			Public FahrerNr As String
			Public FahrerName As String
			Public FahrerAdresse As String
			Public FahrerPostleitzahl As String
			Public FahrerOrt As String
			Public FahrerTelefonPrivat As String
			Public FahrerTelefonBeruflich As String
			Public FahrerTelefonMobil As String
			Public FahrerEmailAdresse As String
			''' <summary>
			''' These DateTime fields hold the default DateTime when the source column is NULL.
			''' </summary>
			Public FahrerGeburtsdatum As DateTime
			Public FahrerFührerscheinID As Integer
			Public FahrerFührerscheinnummer As String
			Public FahrerFührerscheinAusstellungsdatum As DateTime
			Public FahrerFührerscheinAblaufdatum As DateTime
			Public FahrerFührerscheinAusstellungsbehörde As String
			Public FahrerFührerscheinAusgabedatum As DateTime
			Public FahrerFührerscheinnummerZ As String
			Public FahrerFührerscheinDatumZ As DateTime
			Public FahrerFührerscheinklassenZ As String
			Public KundeFirma As String
			Public KundeRechnungsadresse As String
			Public KundeOrt As String
			Public KundePostleitzahl As String
			Public KundeTelefonnummer As String
			Public KundeFaxnummer As String
			Public KundeUStIdNr As String
			Public KundeSWIFT As String
			Public KundeIBAN As String
			Public KundeKontonummer As String
			Public Beschreibung As String
			Public UnfallDatum As DateTime
			Public Unfallort As String
			Public Land As String
			Public Eigenschaden As String
			Public Geschädigter As String
			Public Adresse As String
			Public Postleitzahl As String
			Public Ort As String
			Public Fahrzeug As String
			Public UnfallkopfKennzeichen As String
			Public VersicherungsName As String
			Public UnfallkopfVersicherungsNr As String
			Public Telefonnummer As String
			Public Fremdschaden As String
			Public Bemerkung As String
			Public Erledigt As Boolean
			Public Datum As DateTime
			Public Polizeibericht As Boolean
			Public PolizeiberichtText As String
			Public Stillstand As Boolean
			Public StillstandText As String
			''' <summary>
			''' Both sums are 0 when the source column is NULL.
			''' </summary>
			Public SummeEigenschaden As Double
			Public SummeFremdschaden As Double
			Public Erfasser As String
			Public Freifeld0 As String
			Public Freifeld1 As String
			Public Freifeld2 As String
			Public Freifeld3 As String
			Public Freifeld4 As String
			Public Freifeld5 As String
			Public Freifeld6 As String
			Public Freifeld7 As String
			Public Freifeld8 As String
			Public Freifeld9 As String
			Public Freifeld10 As String
			Public Freifeld11 As String
			Public Freifeld12 As String
			Public Freifeld13 As String
			Public Freifeld14 As String
			Public Freifeld15 As String
			Public Freifeld16 As String
			Public Freifeld17 As String
			Public Freifeld18 As String
			Public Freifeld19 As String
			''' <summary>
			''' Free fields 20 to 24 are dates and 25 to 29 are flags. Their types must match the
			''' column types in abfr_unfallbericht, because GetDetails assigns them without
			''' conversion.
			''' </summary>
			Public Freifeld20 As DateTime
			Public Freifeld21 As DateTime
			Public Freifeld22 As DateTime
			Public Freifeld23 As DateTime
			Public Freifeld24 As DateTime
			Public Freifeld25 As Boolean
			Public Freifeld26 As Boolean
			Public Freifeld27 As Boolean
			Public Freifeld28 As Boolean
			Public Freifeld29 As Boolean
		End Structure

		''' <summary>
		''' One element of the GetList array. Element 0 carries only the status and row count, with
		''' empty strings. Elements from 1 on carry one accident each, and Index equals the array
		''' position.
		''' </summary>
		Public Structure Accident_Response
			Public IsSuccessful As Boolean
			Public Message As String
			Public MessageID As Integer

			Public Index As Integer
			Public UnfallID As Integer
			Public KFZNr As Integer
			Public Kennzeichen As String
			Public Unfallart As String
			Public Unfallartbez As String
			Public Bezeichnung As String
			''' <summary>
			''' Stays 0 when the accident has no driver, because GetList skips the NULL from the
			''' LEFT JOIN.
			''' </summary>
			Public FahrerID As Integer
			Public FahrerNr As String
			Public FahrerName As String
			Public UnfallDatum As Date
			Public Erledigt As Boolean
			''' <summary>
			''' Keeps the default Date value when Datum is NULL in UnfallKopf.
			''' </summary>
			Public Datum As Date
			Public PersonalID As Integer
			Public PersonalName As String
		End Structure

	End Class

End Class
