Imports quadelio.General
Imports Microsoft.Data.SqlClient

Public Class Sale


	''' <summary>
	''' Functions to create multiple and single invoices
	''' </summary>
	Public Class Invoicing


		''' <summary>
		''' Applies the formatting for the given invoice number deciding on the sale type (VKArt) and the format specified in the Parameter table.
		''' If nrkreisformat contains [RechnungsdatumYY] the number is formatted by taking the last 2 digits of the year of the invoicing date from the respective header record.
		''' </summary>
		''' <param name="VKArt">Sale type: WA = Fahrzeugvermietungen, TA = Tankabrechnung, MR = Manuelle Rechnung (MinimalRechnung)</param>
		''' <param name="rechnungsNummer">The invoice number to format</param>
		''' <returns>Returns the formatted invoice number or, in case of an error, the input invoice number</returns>
		''' <remarks>Refers to Q42844</remarks>
		Public Shared Function FormatInvoiceNumber(dataConnection As Database, VKArt As String, rechnungsNummer As String) As String


			Dim RGNR As Integer = 0

			' Only numbers that parse as Integer are formatted, and anything else is returned
			' unchanged.
			If Not Integer.TryParse(rechnungsNummer, RGNR) Then
				Return rechnungsNummer
			End If


			Dim retNumber As String = String.Empty
			Dim nrkreisformat As String = String.Empty


			' Each sale type reads its own parameter, and unknown types get the plain number.
			Select Case VKArt
				Case "WA"
					If ParameterAktiviert(dataConnection, 156, "Text", nrkreisformat) Then
						retNumber = FormatRechnungsnummer(dataConnection, VKArt, RGNR, nrkreisformat)
					Else
						' Str puts a leading space before a positive number, and Trim removes it.
						retNumber = Trim(Str(RGNR))
					End If
				Case "TA"
					If ParameterAktiviert(dataConnection, 1156, "Text", nrkreisformat) Then
						retNumber = FormatRechnungsnummer(dataConnection, VKArt, RGNR, nrkreisformat)
					Else
						retNumber = Trim(Str(RGNR))
					End If
				Case "MR"
					If ParameterAktiviert(dataConnection, 2156, "Text", nrkreisformat) Then
						retNumber = FormatRechnungsnummer(dataConnection, VKArt, RGNR, nrkreisformat)
					Else
						retNumber = Trim(Str(RGNR))
					End If
				Case Else
					retNumber = Trim(Str(RGNR))
			End Select

			Return retNumber

		End Function

		''' <summary>
		''' Formats the given invoice number according to the given format instructions.
		''' If nrkreisformat contains instructions for the Year of the Invoicing date ([RechnungsdatumYY]) the invoicing date will be retrieved from the respective Invoice header record.
		''' </summary>
		''' <param name="dataConnection">Database object</param>
		''' <param name="VKArt">Sale Type: WA = Fahrzeugvermietungen, TA = Tankabrechnung, MR = Manuelle Rechnung (MinimalRechnung)</param>
		''' <param name="RGNR">The invoice number to be formatted</param>
		''' <param name="nrkreisformat">The instructions for formatting as they should look like in the output.</param>
		''' <returns>The formatted invoice number formatted as specified in nrkreisformat.</returns>
		Private Shared Function FormatRechnungsnummer(dataConnection As Database, VKArt As String, RGNR As Long, nrkreisformat As String) As String


			' A token other than RechnungsdatumYY leaves the plain number.
			Dim retNumber As String = Trim(Str(RGNR))
			Dim bracketContent As String = ExtractBetweenBrackets(nrkreisformat)
			Dim sql As String

			' ExtractBetweenBrackets returns Nothing when there are no brackets, and in VB Nothing
			' = "" is True, so a format without a token goes straight to Format.
			If bracketContent = "" Then

				' Plain numeric format, for example 42 with "000000" gives "000042".
				retNumber = Format(RGNR, nrkreisformat)

			ElseIf bracketContent = "RechnungsdatumYY" Then

				'Read invoicing Date from invoice header record
				Select Case VKArt

					Case "WA"
						sql = $"SELECT * FROM RechnungKopf WHERE RechnungsNr= {RGNR}"

					Case "TA"
						sql = $"SELECT * FROM TankabrechnungKopf WHERE RechnungsNr= {RGNR}"

					Case "MR"
						sql = $"SELECT * FROM ManuelleRechnungKopf WHERE RechnungsNr= {RGNR}"

				End Select

				Dim Invoice As DataTable = dataConnection.FillDataTable(sql)

				' Every column value of the first header row is turned into a string, so
				' Rechnungsdatum is parsed back with CDate below.
				Dim columns As Dictionary(Of String, String) _
				  = Invoice.Columns.OfType(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) Invoice.Rows.OfType(Of DataRow)().First()(col.ColumnName).ToString())


				' The two year digits replace the bracket token and then act as literal characters
				' in the numeric format. With the digits "YY" and the format
				' "[RechnungsdatumYY]0000", number 42 becomes "YY0042".
				retNumber = Format(RGNR, Replace(nrkreisformat, "[" & bracketContent & "]", Format(CDate(columns("Rechnungsdatum")), "yy")))

			End If

			Return retNumber

		End Function

		''' <summary>
		''' Extracts the value between enclosing square brackets in a string.
		''' </summary>
		''' <param name="inputStr">The input string</param>
		''' <returns>Returns the value between the square brackets as string</returns>
		Private Shared Function ExtractBetweenBrackets(inputStr As String) As String


			Dim start As Integer = InStr(inputStr, "[")

			If start = 0 Then Return Nothing

			' The search starts at the opening bracket, so only the first bracket pair is used.
			Dim [end] As Integer = InStr(start, inputStr, "]")

			If [end] = 0 Then Return Nothing

			' For "[abc]000", start is 1 and end is 5, so Mid returns "abc".
			Return Mid(inputStr, start + 1, [end] - start - 1)

		End Function

		''' <summary>
		''' Checks whether a parameter is activated or not and - if activated - returns the requested value from parameters table.
		''' </summary>
		''' <param name="dataConnection">Database object.</param>
		''' <param name="parameterNumber">The parameter number from Parameter table in database to be processed.</param>
		''' <param name="column">The column name in Parameter tables to be retrieved. If the column does not exist or the parameter is not activated the function returns False.</param>
		''' <param name="formatString">The value from the parameters column. formatString is not modified if the parameter is not activated or the column does not exist in the parameter table.</param>
		''' <returns>True if parameter is activated and the column exists, otherwise False.</returns>
		Private Shared Function ParameterAktiviert(dataConnection As Database, parameterNumber As Integer, column As String, ByRef formatString As String) As Boolean


			Dim sql As String = $"select * from Parameter where ParameterNr = {parameterNumber}"
			Dim param As DataTable = dataConnection.FillDataTable(sql)
			If param.Rows.Count = 0 Then Return False

			Dim columns As Dictionary(Of String, String) _
			  = param.Columns.OfType(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) param.Rows.OfType(Of DataRow)().First()(col.ColumnName).ToString())

			' Aktiviert is checked first, so an inactive parameter returns False even when the
			' requested column exists.
			If Not CBool(columns("Aktiviert")) Then
				Return False
			End If

			If Not columns.ContainsKey(column) Then
				Return False
			Else
				' formatString is assigned only on this path, and in every other case the caller
				' keeps its value.
				formatString = columns(column)
				Return True
			End If

		End Function



	End Class


End Class
