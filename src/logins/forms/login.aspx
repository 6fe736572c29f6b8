<%@ Page Inherits="logins_forms_login" %>
<!DOCTYPE html>
<html>
<head><title>Login</title></head>
<body>
    <form id="form1" runat="server">
        Username <asp:TextBox ID="UserName" runat="server" /><br />
        Password <asp:TextBox ID="Password" runat="server" TextMode="Password" /><br />
        <asp:Button ID="LoginButton" runat="server" Text="Login" />
        <p><asp:Label ID="StatusLabel" runat="server" /></p>
    </form>
</body>
</html>
