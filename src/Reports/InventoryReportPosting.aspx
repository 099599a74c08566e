<%@ Page AutoEventWireup="false" Inherits="BeldeTix.InventoryReportPosting" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Inventory Posting List</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
