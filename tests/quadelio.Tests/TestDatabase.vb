Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in (stubs/sqlserver) with the schema loaded; SELLADOR_CONNECTION_STRING
''' points elsewhere where set. Tests open a General.Database on it, as the Shared entry points do.
''' </summary>
Public Module TestDatabase
    Public ReadOnly Property ConnectionString As String
        Get
            Dim fromEnvironment As String = Environment.GetEnvironmentVariable("SELLADOR_CONNECTION_STRING")
            If Not String.IsNullOrWhiteSpace(fromEnvironment) Then Return fromEnvironment
            Return "Provider=SQLOLEDB.1;Data Source=127.0.0.1,1433;Initial Catalog=SellaDor;User ID=sellador;Password=DB_PASSWORD_PLACEHOLDER"
        End Get
    End Property

    Public Function Open() As quadelio.General.Database
        Return New quadelio.General.Database(ConnectionString)
    End Function

    Public Function Rows(sql As String) As Data.DataRowCollection
        Using db As quadelio.General.Database = Open()
            Return db.FillDataTable(sql).Rows
        End Using
    End Function

    ''' <summary>The first value of a query's first row.</summary>
    Public Function Value(sql As String) As Object
        Return Rows(sql)(0)(0)
    End Function

    ''' <summary>A Database that another request opened and has disposed again, as each Shared entry point does at its end.</summary>
    Public Function Ended() As quadelio.General.Database
        Dim db As quadelio.General.Database = Open()
        db.Dispose()
        Return db
    End Function

    ''' <summary>Runs a job under the German culture (decimal comma, dates as day.month.year).</summary>
    Public Sub InGerman(job As Action)
        Dim before As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            job()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    ''' <summary>Runs setup SQL (several statements, each on its own) and fails the test on an error.</summary>
    Public Sub Execute(ParamArray statements As String())
        Using db As quadelio.General.Database = Open()
            For Each sql As String In statements
                Dim result As quadelio.General.General_Response = db.ExecuteSQL(sql)
                Assert.True(result.IsSuccessful, sql & ": " & result.Message)
            Next
        End Using
    End Sub
End Module

''' <summary>
''' Base of test classes whose jobs each get their own Database, as the Shared entry points open
''' one; all are disposed after the test.
''' </summary>
Public MustInherit Class OneDatabasePerCall
    Implements IDisposable

    Private ReadOnly opened As New List(Of quadelio.General.Database)

    Protected Function Db() As quadelio.General.Database
        opened.Add(TestDatabase.Open())
        Return opened.Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        opened.ForEach(Sub(db) db.Dispose())
    End Sub
End Class
