<%@ Page Title="Warehouse Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.WarehouseForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 75%; vertical-align: top">
    <table class="form">
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkMain" runat="server" Text="Main Warehouse" /></td></tr>
        <tr><td>In Transit</td><td><asp:DropDownList ID="cboInTransit" runat="server"><asp:ListItem Value="No" Text="No"></asp:ListItem><asp:ListItem Value="Yes" Text="Yes"></asp:ListItem></asp:DropDownList></td></tr>
        <tr><td>Street / PO Box</td><td><asp:TextBox ID="txtStreetPOBox" runat="server"></asp:TextBox></td></tr>
        <tr><td>Street No</td><td><asp:TextBox ID="txtStreetNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Block</td><td><asp:TextBox ID="txtBlock" runat="server"></asp:TextBox></td></tr>
        <tr><td>Building / Floor / Room</td><td><asp:TextBox ID="txtBFR" runat="server"></asp:TextBox></td></tr>
        <tr><td>Zip Code</td><td><asp:TextBox ID="txtZipCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>City</td><td><asp:TextBox ID="txtCity" runat="server"></asp:TextBox></td></tr>
        <tr><td>Province</td><td><asp:TextBox ID="txtProvince" runat="server"></asp:TextBox></td></tr>
        <tr><td>Country</td><td><asp:TextBox ID="txtCountry" runat="server"></asp:TextBox></td></tr>
        <tr><td>State</td><td><asp:TextBox ID="txtState" runat="server"></asp:TextBox></td></tr>
        <tr><td>TIN</td><td><asp:TextBox ID="txtTin" runat="server"></asp:TextBox></td></tr>
        <tr><td>GLN</td><td><asp:TextBox ID="txtGln" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>
</asp:Content>
