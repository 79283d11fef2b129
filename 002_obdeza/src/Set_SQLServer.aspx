<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Set_SQLServer.aspx.vb" Inherits="obdeza.Set_SQLServer" %>
<!DOCTYPE html>
<html>
<head>
    <title>SQL Server</title>
</head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="lblKopfzeile" runat="server" Text="Datenbankverbindung" Font-Bold="true" /></p>
        <p>SQL Server:<br />
            <asp:ListBox ID="SQLServer_ListBox" runat="server" AutoPostBack="true" Rows="5" Width="300px" /><br />
            <asp:TextBox ID="SQLServer_TB" runat="server" Width="300px" /></p>
        <p><asp:CheckBox ID="WinAuth_CB" runat="server" AutoPostBack="true" Text="Windows-Authentifizierung" /><br />
            <asp:CheckBox ID="SQLServerAuth_CB" runat="server" AutoPostBack="true" Text="SQL Server-Authentifizierung" /></p>
        <p>Benutzer:<br /><asp:TextBox ID="SQLUser_TB" runat="server" AutoPostBack="true" Width="300px" /></p>
        <p>Passwort:<br /><asp:TextBox ID="SQLPwd_TB" runat="server" TextMode="Password" Width="300px" /></p>
        <p><asp:Button ID="TestSQL_Btn" runat="server" Text="Test" /></p>
        <p>Datenbank:<br /><asp:ListBox ID="SQLTable_ListBox" runat="server" Rows="8" Width="300px" /></p>
        <p><asp:Button ID="SQLSave_Btn" runat="server" Text="Speichern" /></p>
        <p><asp:Label ID="Info_Lbl" runat="server" /></p>
    </form>
</body>
</html>
