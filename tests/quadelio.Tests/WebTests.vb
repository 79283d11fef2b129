Imports System.Reflection
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>obdeza's web services in process, as the host calls them: the connection string comes from SELLADOR_CONNECTION_STRING.</summary>
Public Class WebTests
    Public Sub New()
        ' The services read their connection string from the variable this constant names. Setting
        ' it per instance points them at the same database as TestDatabase. The variable is
        ' process-wide, and test parallelization is disabled for the assembly.
        Environment.SetEnvironmentVariable(obdeza.WebserviceConfiguration.SellaDorConnectionStringEnvironmentVariable, TestDatabase.ConnectionString)
    End Sub

    <Fact>
    Public Sub ListUserLoginsListsFixedLoginsAndPersonalWithAnmeldung()
        ' Staff 9001 may log in (Anmeldung 1), while 9002 may not.
        TestDatabase.Execute("DELETE FROM Personal WHERE ID BETWEEN 9000 AND 9099",
                             "INSERT INTO Personal (ID, FahrerName, Anmeldung) VALUES (9001, 'Web Eins', 1), (9002, 'Web Zwei', 0)")
        Dim logins As List(Of String) = New obdeza.GeneralRegistration().ListUserLogins().Select(Function(r) r.UserLogin).ToList()
        ' The list starts with four fixed logins, the first an empty string. Staff entries follow
        ' as "ID - FahrerName".
        Assert.Equal({"", "Superuser", "Sachbearbeiter", "Monteur"}, logins.Take(4))
        Assert.Contains("9001 - Web Eins", logins)
        Assert.DoesNotContain("9002 - Web Zwei", logins)
    End Sub

    <Fact>
    Public Sub UncheckingWindowsAuthenticationOnSetSqlServerEnablesUserAndPassword()
        Dim page As New obdeza.Set_SQLServer()
        Dim hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim winAuth As New CheckBox(), sqlAuth As New CheckBox() With {.Checked = True}, user As New TextBox(), password As New TextBox()
        ' These controls are non-public properties on the page, so reflection assigns them on an
        ' instance that never goes through the page lifecycle.
        Dim place = Sub(name As String, control As Object) GetType(obdeza.Set_SQLServer).GetProperty(name, hidden).SetValue(page, control)
        place("WinAuth_CB", winAuth)
        place("SQLServerAuth_CB", sqlAuth)
        place("SQLUser_TB", user)
        place("SQLPwd_TB", password)
        place("SQLTable_ListBox", New ListBox())
        ' The handler is non-public, so it is invoked with the checkbox as sender.
        Dim changed = Sub() GetType(obdeza.Set_SQLServer).GetMethod("WinAuth_CB_CheckedChanged", hidden).Invoke(page, {winAuth, EventArgs.Empty})
        winAuth.Checked = True
        changed()
        ' The SQL auth box starts checked, so the first call is what clears it and disables user
        ' and password.
        Assert.False(sqlAuth.Checked Or user.Enabled Or password.Enabled)
        winAuth.Checked = False
        changed()
        Assert.True(sqlAuth.Checked And user.Enabled And password.Enabled)
    End Sub

    <Fact>
    Public Sub ValidateMobileDeviceLoginWithoutUserAnswers101()
        ' An empty user name is answered with 101.
        Assert.Equal(101, New obdeza.GeneralRegistration().ValidateMobileDeviceLogin("", "x", "d").MessageID)
    End Sub
End Class
