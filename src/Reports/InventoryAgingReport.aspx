<%@ Page AutoEventWireup="false" Inherits="BeldeTix.InventoryAgingReport" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Inventory Aging</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer2" runat="server" />
    </form>
</body>
</html>
