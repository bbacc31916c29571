<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="test.aspx.vb" Inherits="WineDraw.test" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <title>Test</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
