' Stand-in for System.Data.OleDb (SQLOLEDB provider), which Mono does not implement.
' Compiled into 001_quadelio and 002_obdeza; a type defined in the compilation wins over the one
' in System.Data.dll. It keeps the SQL Server connection string, hands each command on to the
' MariaDB server of stubs/sqlserver through MySqlConnector, and translates in Translate the
' T-SQL that SQL Server takes and MariaDB refuses. Only the members the two projects call.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Each command on a connection runs on the one MySqlConnection that Open keeps in Session.
    ''' Prepare copies the SQL into a MySqlCommand, rewritten by Translate or turned into a CALL,
    ''' together with the positional parameter values. ExecuteReader copies the whole result into an
    ''' OleDbDataReader, which ExecuteScalar and Fill then read.
    ''' </summary>
    Public Enum OleDbType
        [Boolean] = 11
        [Integer] = 3
        [Date] = 7
        VarChar = 200
    End Enum

    Public Class OleDbException
        Inherits DbException
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Friend Session As MySqlConnection
        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>Opens one database session for this connection; Windows logins are refused.</summary>
        Public Sub Open()
            ' Opening twice starts a second session over the first, where the real OleDbConnection
            ' throws InvalidOperationException; the Provider key and any other unlisted key are
            ' ignored.
            Dim given As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dim target As New MySqlConnectionStringBuilder() With {.ConvertZeroDateTime = True, .CharacterSet = "utf8mb4"}
            For Each key As String In given.Keys
                Dim value As String = given(key).ToString()
                Select Case key.ToLowerInvariant()
                    Case "data source", "server"
                        Dim parts As String() = value.Split(","c)
                        target.Server = parts(0).Trim()
                        If parts.Length > 1 Then target.Port = CUInt(parts(1).Trim())
                    Case "initial catalog", "database"
                        target.Database = value
                    Case "user id", "uid"
                        target.UserID = value
                    Case "password", "pwd"
                        target.Password = value
                    Case "integrated security", "trusted_connection"
                        If value.ToLowerInvariant() <> "false" Then
                            Throw New OleDbException("Login failed: Windows authentication is not available.", Nothing)
                        End If
                End Select
            Next
            Try
                Session = New MySqlConnection(target.ConnectionString)
                Session.Open()
            Catch ex As MySqlException
                Session = Nothing
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Nothing, Me)
        End Function

        Public Sub Close()
            If Session IsNot Nothing Then Session.Dispose()
            Session = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Overloads Function Add(name As String, type As OleDbType) As OleDbParameter
            Dim p As New OleDbParameter()
            ' Name and type are dropped, where the real collection sets ParameterName and
            ' OleDbType on the new parameter.
            Add(p)
            Return p
        End Function

        Public Function AddWithValue(name As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter() With {.Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(sql As String, connection As OleDbConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub

        Private Function Prepare() As MySqlCommand
            If Connection Is Nothing OrElse Connection.Session Is Nothing Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            Dim sql As String = CommandText
            If CommandType = CommandType.StoredProcedure Then
                ' SQL Server finds a system procedure (sp_...) in master from any database.
                sql = "CALL " & If(sql.StartsWith("sp_", StringComparison.OrdinalIgnoreCase), "master.", "") & sql
            Else
                sql = Translate(sql)
            End If
            Dim cmd As New MySqlCommand(sql, Connection.Session)
            For Each p As OleDbParameter In Parameters
                cmd.Parameters.Add(New MySqlParameter() With {.Value = If(p.Value, DBNull.Value)})
            Next
            Return cmd
        End Function

        ''' <summary>Runs the command and reads its whole result, so the session is free again at once.</summary>
        Public Function ExecuteReader() As OleDbDataReader
            Try
                Using cmd As MySqlCommand = Prepare(), reader As MySqlDataReader = cmd.ExecuteReader()
                    Return New OleDbDataReader(reader)
                End Using
            Catch ex As MySqlException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using cmd As MySqlCommand = Prepare()
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As MySqlException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            Dim reader As OleDbDataReader = ExecuteReader()
            If reader.Read() Then Return reader.GetValue(0)
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>The T-SQL that SQL Server takes and MariaDB (sql_mode MSSQL) refuses, in one place.</summary>
        Public Shared Function Translate(sql As String) As String
            ' The real OleDbCommand hands CommandText to the provider unchanged; here, for
            ' example, "SELECT TOP (2) Name FROM T ORDER BY Name" becomes "SELECT Name FROM T
            ' ORDER BY Name LIMIT 2", with LIMIT appended to the end of the whole text.
            Dim top As Match = Regex.Match(sql, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = sql.Remove(top.Index, top.Length).Insert(top.Index, "SELECT ").TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
            End If
            sql = Regex.Replace(sql, "CONVERT\s*\(\s*DATETIME\s*,\s*('[^']*')\s*,\s*102\s*\)", "CAST($1 AS DATETIME)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "SYSUTCDATETIME\s*\(\s*\)", "UTC_TIMESTAMP()", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bAS\s+Limit\b", "AS [Limit]", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "'(?:[^']|'')*'", AddressOf TranslateLiteral)
        End Function

        ''' <summary>
        ''' 'True'/'False' as SQL Server converts them to bit; a Date written as text in month/day/year
        ''' order (as the invariant and the en-US culture write it), which is how SQL Server with its
        ''' default language us_english reads date text, whatever the client's culture.
        ''' </summary>
        Private Shared Function TranslateLiteral(literal As Match) As String
            Dim text As String = literal.Value.Substring(1, literal.Value.Length - 2)
            If String.Equals(text, "True", StringComparison.OrdinalIgnoreCase) Then Return "1"
            If String.Equals(text, "False", StringComparison.OrdinalIgnoreCase) Then Return "0"
            For Each language As CultureInfo In {CultureInfo.InvariantCulture, CultureInfo.GetCultureInfo("en-US")}
                Dim f As DateTimeFormatInfo = language.DateTimeFormat
                Dim value As Date
                If Date.TryParseExact(text, {f.ShortDatePattern & " " & f.LongTimePattern, f.ShortDatePattern}, language, DateTimeStyles.None, value) Then
                    Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If
                If Date.TryParseExact(text, f.LongTimePattern, language, DateTimeStyles.None, value) Then
                    Return "'" & value.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If
            Next
            Return literal.Value
        End Function
    End Class

    ''' <summary>A result read whole; names resolve case-insensitively, the first match wins.</summary>
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly names As New List(Of String)
        Friend ReadOnly Types As New List(Of Type)
        Friend ReadOnly Rows As New List(Of Object())
        Private position As Integer = -1

        Friend Sub New(reader As MySqlDataReader)
            For i As Integer = 0 To reader.FieldCount - 1
                names.Add(reader.GetName(i))
                Types.Add(If(reader.GetDataTypeName(i).ToUpperInvariant() = "BIT", GetType(Boolean), reader.GetFieldType(i)))
            Next
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                For i As Integer = 0 To row.Length - 1
                    If Types(i) Is GetType(Boolean) AndAlso Not TypeOf row(i) Is DBNull Then row(i) = Convert.ToBoolean(row(i))
                Next
                Rows.Add(row)
            End While
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Rows.Count > 0
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return names.Count
            End Get
        End Property

        Public Function Read() As Boolean
            position += 1
            Return position < Rows.Count
        End Function

        Public Function GetName(i As Integer) As String
            Return names(i)
        End Function

        Public Function GetOrdinal(name As String) As Integer
            Dim i As Integer = names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException(name)
            Return i
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return Rows(position)(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Rows(position)(GetOrdinal(name))
            End Get
        End Property

        Public Function GetValue(i As Integer) As Object
            Return Item(i)
        End Function

        Public Function GetString(i As Integer) As String
            ' CStr turns a number or date into text, where the real GetString throws
            ' InvalidCastException on a column that is not a string.
            Return CStr(Item(i))
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return TypeOf Item(i) Is DBNull
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly command As OleDbCommand

        Public Sub New(command As OleDbCommand)
            Me.command = command
        End Sub

        Public Sub New(sql As String, connection As OleDbConnection)
            command = New OleDbCommand(sql, connection)
        End Sub

        ''' <summary>
        ''' The real adapter opens a closed connection itself and fills a table's existing columns
        ''' of the same name; here the connection must already be open, and a name already present
        ''' gets a new numbered column.
        ''' </summary>
        Public Function Fill(table As DataTable) As Integer
            Dim reader As OleDbDataReader = command.ExecuteReader()
            For i As Integer = 0 To reader.FieldCount - 1
                ' A repeated name gets a number, as SQL Server's adapter gives it.
                Dim name As String = reader.GetName(i), n As Integer = 0
                While table.Columns.Contains(name)
                    n += 1
                    name = reader.GetName(i) & n
                End While
                table.Columns.Add(name, reader.Types(i))
            Next
            For Each row As Object() In reader.Rows
                table.Rows.Add(row)
            Next
            Return reader.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Public Property QuotePrefix As String = ""
        Public Property QuoteSuffix As String = ""

        Public Function QuoteIdentifier(name As String) As String
            Return QuotePrefix & name.Replace(QuoteSuffix, QuoteSuffix & QuoteSuffix) & QuoteSuffix
        End Function
    End Class

End Namespace
