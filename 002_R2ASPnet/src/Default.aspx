<%@ Page Language="C#" AutoEventWireup="false" Inherits="R2ASP.net._Default" %>
<!DOCTYPE html>
<html>
<head>
    <title>R2ASP.net</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ListBox ID="List1" runat="server" Rows="12" />
        <asp:Button ID="btnGenUID" runat="server" Text="GenUID" />
        <asp:Button ID="btnRead" runat="server" Text="Read" />
        <asp:Button ID="btnWrite" runat="server" Text="Write" />
    </form>
</body>
</html>
