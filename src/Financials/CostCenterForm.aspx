<%@ Page Title="Cost Center" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CostCenterForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Code</td><td><asp:TextBox ID="txtPrcCode" runat="server" MaxLength="20"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Sort Code</td><td><asp:TextBox ID="txtSortCode" runat="server"></asp:TextBox></td></tr>
        <tr><td>Dimension</td><td><asp:DropDownList ID="cboDimension" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Cost Center Type</td><td><asp:DropDownList ID="cboCostCenterType" runat="server"></asp:DropDownList></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkHold" runat="server" Text="On Hold" /></td></tr>
        <tr><td>Valid From</td><td><asp:TextBox ID="txtValidFrom" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtValidFrom" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Valid To</td><td><asp:TextBox ID="txtValidTo" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtValidTo" Format="MM/dd/yyyy" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
</asp:Content>
