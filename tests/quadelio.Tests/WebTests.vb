Imports Xunit

''' <summary>obdeza's web services in process, as the host calls them: the connection string comes from SELLADOR_CONNECTION_STRING.</summary>
Public Class WebTests
    Public Sub New()
        Environment.SetEnvironmentVariable(obdeza.WebserviceConfiguration.SellaDorConnectionStringEnvironmentVariable, TestDatabase.ConnectionString)
    End Sub

    <Fact>
    Public Sub ListUserLoginsListsFixedLoginsAndPersonalWithAnmeldung()
        TestDatabase.Execute("DELETE FROM Personal WHERE ID BETWEEN 9000 AND 9099",
                             "INSERT INTO Personal (ID, FahrerName, Anmeldung) VALUES (9001, 'Web Eins', 1), (9002, 'Web Zwei', 0)")
        Dim logins As List(Of String) = New obdeza.GeneralRegistration().ListUserLogins().Select(Function(r) r.UserLogin).ToList()
        Assert.Equal({"", "Superuser", "Sachbearbeiter", "Monteur"}, logins.Take(4))
        Assert.Contains("9001 - Web Eins", logins)
        Assert.DoesNotContain("9002 - Web Zwei", logins)
    End Sub

    <Fact>
    Public Sub ValidateMobileDeviceLoginWithoutUserAnswers101()
        Assert.Equal(101, New obdeza.GeneralRegistration().ValidateMobileDeviceLogin("", "x", "d").MessageID)
    End Sub
End Class
