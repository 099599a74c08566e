<%@ Page AutoEventWireup="false" Inherits="BeldeTix.ReportPO" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Purchase Order Report</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
