<%@ Page AutoEventWireup="false" Inherits="BeldeTix.GRPOReport1" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Goods Receipt PO List</title>
</head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
