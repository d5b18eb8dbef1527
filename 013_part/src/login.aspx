<%@ Page Language="C#" AutoEventWireup="false" Inherits="login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Login</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2><asp:Label ID="Label1" runat="server" Text="TALVITRA" /></h2>
        <asp:Login ID="Login1" runat="server" />
    </form>
</body>
</html>
