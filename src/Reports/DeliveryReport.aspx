<%@ Page AutoEventWireup="false" Inherits="BeldeTix.DeliveryReport" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Delivery List</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
