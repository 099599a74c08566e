<%@ Page AutoEventWireup="false" Inherits="BeldeTix.PrintReportForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Print</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
