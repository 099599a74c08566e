<%@ Page AutoEventWireup="false" Inherits="BeldeTix.ReportInventory" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Inventory Movement</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer2" runat="server" />
    </form>
</body>
</html>
