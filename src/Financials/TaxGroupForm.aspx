<%@ Page Title="Tax Group Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.TaxGroupForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server" MaxLength="20"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Category</td><td>
            <asp:DropDownList ID="cboCategory" runat="server">
                <asp:ListItem Value="" Text=""></asp:ListItem>
                <asp:ListItem Value="I" Text="Input"></asp:ListItem>
                <asp:ListItem Value="O" Text="Output"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Rate (%)</td><td><asp:TextBox ID="txtRate" runat="server"></asp:TextBox></td></tr>
        <tr><td>Effectivity</td><td><asp:TextBox ID="txtEffectivity" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtEffectivity" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Account</td><td><asp:TextBox ID="txtAccount" runat="server"></asp:TextBox></td></tr>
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
