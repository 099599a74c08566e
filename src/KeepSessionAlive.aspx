<%@ Page AutoEventWireup="false" Inherits="BeldeTix.KeepSessionAlive" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta id="MetaRefresh" runat="server" http-equiv="refresh" content="" />
    <title>Keep Session Alive</title>
</head>
<body>
    <form id="form1" runat="server">
        <script type="text/javascript">window.status = '<%= WindowStatusText %>';</script>
    </form>
</body>
</html>
