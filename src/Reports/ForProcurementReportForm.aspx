<%@ Page AutoEventWireup="false" Inherits="BeldeTix.ForProcurementReportForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>For Procurement</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
