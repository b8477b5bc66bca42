<%@ Page Language="C#" AutoEventWireup="false" Inherits="R2ASPnet._Default" %>
<!DOCTYPE html>
<html>
<head>
    <title>R2ASPnet</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="btnGenUID" runat="server" Text="GenUID" />
        <asp:Button ID="btnWrite" runat="server" Text="Write" />
        <asp:Button ID="btnRead" runat="server" Text="Read" />
    </form>
</body>
</html>
