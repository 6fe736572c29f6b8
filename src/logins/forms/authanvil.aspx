<%@ Page Inherits="logins_forms_authanvil" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="App" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title></title>
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <asp:Literal ID="litHead" runat="server" />
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="false" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <img id="Logo" runat="server" alt="" />
        <h2><asp:Label ID="DialogTitleLabel" runat="server" /></h2>
        <p><asp:Label ID="LoginLabel" runat="server" /></p>
        Username <asp:TextBox ID="Username" runat="server" /><br />
        Passcode <asp:TextBox ID="Passcode" runat="server" TextMode="Password" /><br />
        <asp:LinkButton ID="LogonButton" runat="server" Text="Logon" />
        <p><asp:Label ID="StatusLabel" runat="server" Text="Status: Awaiting Login" /></p>
    </form>
</body>
</html>
