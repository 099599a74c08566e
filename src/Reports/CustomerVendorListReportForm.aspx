<%@ Page AutoEventWireup="false" Inherits="BeldeTix.CustomerVendorListReportForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Customer / Vendor List</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
