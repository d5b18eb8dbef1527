<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogData" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Log</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:TextBox ID="TextBox1" runat="server" TextMode="MultiLine" ReadOnly="true" Rows="40" Columns="140" />
    </form>
</body>
</html>
