<%@ Page AutoEventWireup="false" Inherits="BeldeTix.DisplayPrintForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Print</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server"></asp:ScriptManager>
    </form>
</body>
</html>
