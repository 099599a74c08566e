<%@ Page Title="Company Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CompanyForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server" Text="001"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server" Width="300px"></asp:TextBox></td></tr>
        <tr><td>Address1</td><td><asp:TextBox ID="txtAddress1" runat="server" Width="300px"></asp:TextBox></td></tr>
        <tr><td>Address2</td><td><asp:TextBox ID="txtAddress2" runat="server" Width="300px"></asp:TextBox></td></tr>
        <tr><td>Address3</td><td><asp:TextBox ID="txtAddress3" runat="server" Width="300px"></asp:TextBox></td></tr>
        <tr><td>TIN</td><td><asp:TextBox ID="txtTinNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Accreditation No</td><td><asp:TextBox ID="txtAccreditationNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Business Style</td><td><asp:TextBox ID="txtBusinessStyle" runat="server"></asp:TextBox></td></tr>
        <tr><td>Provider Name</td><td><asp:TextBox ID="txtProviderName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Provider Address</td><td><asp:TextBox ID="txtProviderAddress" runat="server"></asp:TextBox></td></tr>
        <tr><td>Provider TIN</td><td><asp:TextBox ID="txtProviderTINNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Provider Accreditation No.</td><td><asp:TextBox ID="txtProviderAccNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Accreditation Date Issued</td><td><asp:TextBox ID="txtProviderAccDateIssued" runat="server"></asp:TextBox> <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtProviderAccDateIssued" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Accreditation Valid Until</td><td><asp:TextBox ID="txtProviderAccValidUntil" runat="server"></asp:TextBox> <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtProviderAccValidUntil" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Provider PTU No.</td><td><asp:TextBox ID="txtProviderPTUNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>PTU Date Issued</td><td><asp:TextBox ID="txtProviderPTUDateIssued" runat="server"></asp:TextBox> <ajaxToolkit:CalendarExtender ID="CalendarExtender5" runat="server" TargetControlID="txtProviderPTUDateIssued" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>PTU Valid Until</td><td><asp:TextBox ID="txtProviderPTUValidUntil" runat="server"></asp:TextBox> <ajaxToolkit:CalendarExtender ID="CalendarExtender6" runat="server" TargetControlID="txtProviderPTUValidUntil" Format="MM/dd/yyyy" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" Visible="false" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
