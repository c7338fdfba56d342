<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.SendAuthentication" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Link your network account</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
