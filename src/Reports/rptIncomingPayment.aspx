<%@ Page AutoEventWireup="false" Inherits="BeldeTix.rptIncomingPayment" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Incoming Payment</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
