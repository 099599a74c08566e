<%@ Page Title="Withholding Tax Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.WithHoldingTaxForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Code</td><td><asp:TextBox ID="txtWTCode" runat="server" MaxLength="20"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtWTName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Category</td><td>
            <asp:DropDownList ID="cboCategory" runat="server">
                <asp:ListItem Value="" Text=""></asp:ListItem>
                <asp:ListItem Value="I" Text="Input"></asp:ListItem>
                <asp:ListItem Value="O" Text="Output"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Rate (%)</td><td><asp:TextBox ID="txtRate" runat="server"></asp:TextBox></td></tr>
        <tr><td>Effectivity</td><td><asp:TextBox ID="txtEffectivity" runat="server"></asp:TextBox>
            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtEffectivity" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Base Type</td><td>
            <asp:DropDownList ID="cboBaseType" runat="server">
                <asp:ListItem Value="" Text=""></asp:ListItem>
                <asp:ListItem Value="N" Text="Net"></asp:ListItem>
                <asp:ListItem Value="G" Text="Gross"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>% Base Amount</td><td><asp:TextBox ID="txtBaseAmount" runat="server"></asp:TextBox></td></tr>
        <tr><td>Rounding Type</td><td>
            <asp:DropDownList ID="cboRoundingType" runat="server">
                <asp:ListItem Value="" Text=""></asp:ListItem>
                <asp:ListItem Value="N" Text="No Rounding"></asp:ListItem>
                <asp:ListItem Value="R" Text="Round"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Official Code</td><td><asp:TextBox ID="txtOfficialCode" runat="server"></asp:TextBox></td></tr>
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
