<%@ Page AutoEventWireup="false" Inherits="BeldeTix.StoreReportInventory" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Store Inventory</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer2" runat="server" />
    </form>
</body>
</html>
