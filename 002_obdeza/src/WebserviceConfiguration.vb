Imports System.Configuration
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Module WebserviceConfiguration
    Public Const SellaDorConnectionStringEnvironmentVariable As String = "SELLADOR_CONNECTION_STRING"

    ''' <summary>
    ''' The environment variable takes priority whenever it holds non-blank text; a value made only
    ''' of spaces counts as unset. Nothing is cached, so each call reads both sources again.
    ''' </summary>
    Public Function GetSellaDorConnectionString() As String
        Dim envConnectionString As String = Environment.GetEnvironmentVariable(SellaDorConnectionStringEnvironmentVariable)

        If Not String.IsNullOrWhiteSpace(envConnectionString) Then
            Return envConnectionString
        End If

        Dim connectionStringFromConfig As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("SellaDorConnectionString")
        ' A missing config entry raises ConfigurationErrorsException, so callers never receive
        ' Nothing as a connection string.
        If (connectionStringFromConfig Is Nothing) Then
            Throw New ConfigurationErrorsException("ConnectionString 'SellaDorConnectionString' is not configured.")
        End If

        Return connectionStringFromConfig.ConnectionString
    End Function

End Module
