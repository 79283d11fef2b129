Imports Xunit
Imports quadelio

''' <summary>General.Database on the SQL Server stand-in, through the OleDb replacement.</summary>
Public Class DatabaseTests
    ''' <summary>
    ''' The constructor drops and recreates StandInProbe, and xUnit builds a new instance for each
    ''' test, so every test starts on an empty table whose IDs begin again. Each test then opens a
    ''' General.Database with TestDatabase.Open and checks typed values, positional parameters,
    ''' readers that stay usable while later commands run, the rewritten T-SQL, and how errors are
    ''' reported.
    ''' </summary>
    Public Sub New()
        TestDatabase.Execute("DROP TABLE IF EXISTS StandInProbe",
                             "CREATE TABLE StandInProbe (ID int AUTO_INCREMENT PRIMARY KEY, Name varchar(50), Aktiv bit NOT NULL DEFAULT 0, Datum datetime NULL, Zeit time NULL, Betrag decimal(10,2) NULL)")
    End Sub

    <Fact>
    Public Sub ParameterisedFillDataTableReadsTypedValues()
        TestDatabase.Execute("INSERT INTO StandInProbe (Name, Aktiv, Betrag) VALUES ('Eins', 1, 12.50)", "INSERT INTO StandInProbe (Name) VALUES ('Zwei')")
        Using db As General.Database = TestDatabase.Open()
            ' The two ? placeholders bind "Eins" and "Drei" in order, and no row is named Drei, so
            ' exactly one row comes back.
            Dim dt As Data.DataTable = db.FillDataTable("SELECT * FROM StandInProbe WHERE Name=? OR Name=? ORDER BY ID", "Eins", "Drei")
            Assert.Equal(1, dt.Rows.Count)
            ' Lower-case "aktiv" still finds the Aktiv column because DataTable column lookup
            ' ignores case; the bit column arrives as Boolean, so comparing it with True works.
            Assert.True(dt.Rows(0)("aktiv") = True)
            Assert.Equal(12.5D, Assert.IsType(Of Decimal)(dt.Rows(0)("Betrag")))
        End Using
    End Sub

    <Fact>
    Public Sub IdentityAfterInsertAndReadersLeftOpen()
        Using db As General.Database = TestDatabase.Open()
            Assert.True(db.ExecuteSQL("INSERT INTO StandInProbe (Name) VALUES ('A')").IsSuccessful)
            Assert.True(db.ExecuteSQL("INSERT INTO StandInProbe (Name) VALUES ('B')").IsSuccessful)
            ' This reader is used after two more commands have run on the same db, so the test
            ' depends on its row staying readable; @@IDENTITY gives the ID of the last insert, row
            ' B.
            Dim identity = db.FillSqlDataReader("SELECT @@IDENTITY AS ID")
            Assert.True(identity.HasRows)
            identity.Read()
            Dim open = db.FillSqlDataReader("SELECT Name FROM StandInProbe ORDER BY ID")
            open.Read()
            ' identity("id") here and identity("ID") below name the same column, ignoring case;
            ' row B becomes C, while open still shows row A, which it read before the update.
            Assert.True(db.ExecuteSQL("UPDATE StandInProbe SET Name='C' WHERE ID=" & identity("id")).IsSuccessful)
            Dim second = db.FillSqlDataReader("SELECT Name FROM StandInProbe WHERE ID=" & identity("ID"))
            second.Read()
            Assert.Equal("A", open("NAME"))
            Assert.Equal("C", second("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub TranslatesTheTSqlMariaDbRefuses()
        Dim today As Date = New Date(2026, 3, 4, 5, 6, 7)
        Using db As General.Database = TestDatabase.Open()
            ' Concatenation formats the Date in the current culture, for example in en-US
            ' '3/4/2026 5:06:07 AM', which becomes '2026-03-04 05:06:07'; TimeOfDay gives
            ' '05:06:07', and 'True' becomes 1.
            Assert.True(db.ExecuteSQL("INSERT INTO StandInProbe (Name, Aktiv, Datum, Zeit) VALUES ('x', 'True', '" & today & "', '" & today.TimeOfDay.ToString() & "')").IsSuccessful)
            ' A Date at midnight concatenates without its time, for example '3/4/2026', which
            ' matches the date-only pattern and is stored as 2026-03-04 00:00:00.
            Assert.True(db.ExecuteSQL("INSERT INTO StandInProbe (Name, Aktiv, Datum) VALUES ('y', 'False', '" & today.Date & "')").IsSuccessful)
            Assert.True(db.ExecuteSQL("INSERT INTO StandInProbe (Name, Datum) VALUES ('z', SYSUTCDATETIME())").IsSuccessful)
            ' TOP (2) becomes a trailing LIMIT 2 and the style-102 CONVERT becomes a CAST;
            ' whatever date row z has, ORDER BY Name with LIMIT 2 keeps x and y.
            Dim dt As Data.DataTable = db.FillDataTable("SELECT TOP (2) Name, Aktiv, Datum, Zeit FROM StandInProbe WHERE Datum >= CONVERT(DATETIME, '2026-03-04 00:00:00', 102) ORDER BY Name")
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal(today, dt.Rows(0)("Datum"))
            Assert.Equal(True, dt.Rows(0)("Aktiv"))
            Assert.Equal(today.TimeOfDay, dt.Rows(0)("Zeit"))
            Assert.Equal(today.Date, dt.Rows(1)("Datum"))
            Assert.Equal(False, dt.Rows(1)("Aktiv"))
            ' AS Limit is rewritten to AS [Limit], and 'True' becomes 1, so only row x is counted.
            Dim limit = db.FillSqlDataReader("SELECT COUNT(ID) AS Limit FROM StandInProbe WHERE Aktiv='True'")
            limit.Read()
            Assert.Equal(1, CInt(limit("Limit")))
        End Using
    End Sub

    <Fact>
    Public Sub BadSqlIsReportedOrThrownNeverAnEmptyResult()
        Using db As General.Database = TestDatabase.Open()
            Assert.False(db.ExecuteSQL("UPDATE NoSuchTable SET x=1").IsSuccessful)
            ' ExecuteSQL reports bad SQL through IsSuccessful, but FillDataTable must throw, with
            ' or without parameters, rather than return an empty table.
            Assert.ThrowsAny(Of Exception)(Function() db.FillDataTable("SELECT * FROM NoSuchTable"))
            Assert.ThrowsAny(Of Exception)(Function() db.FillDataTable("SELECT * FROM NoSuchTable WHERE x=?", 1))
        End Using
    End Sub
End Class
