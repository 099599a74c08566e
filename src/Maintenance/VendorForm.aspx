<%@ Page Title="Vendor Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.VendorForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox> <asp:Button ID="btnGenerate" runat="server" Text="Generate" /></td>
            <td>Payment Terms</td><td><asp:DropDownList ID="cboPaymentTerms" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtName" runat="server" Width="260px"></asp:TextBox></td>
            <td>Currency</td><td><asp:DropDownList ID="cboCurrency" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Last Name</td><td><asp:TextBox ID="txtLastName" runat="server"></asp:TextBox></td>
            <td>Credit Limit</td><td><asp:TextBox ID="txtCreditLimit" runat="server"></asp:TextBox></td></tr>
        <tr><td>First Name</td><td><asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox></td>
            <td>Commitment Limit</td><td><asp:TextBox ID="txtCommitment" runat="server"></asp:TextBox></td></tr>
        <tr><td>Middle Name</td><td><asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox></td>
            <td>Account Balance</td><td><asp:TextBox ID="txtBalance" runat="server"></asp:TextBox></td></tr>
        <tr><td>Address</td><td><asp:TextBox ID="txtAddress" runat="server" Width="260px"></asp:TextBox></td>
            <td>Deliveries</td><td><asp:TextBox ID="txtDeliveries" runat="server"></asp:TextBox></td></tr>
        <tr><td>Mobile No.</td><td><asp:TextBox ID="txtMobileNo" runat="server"></asp:TextBox></td>
            <td>Orders</td><td><asp:TextBox ID="txtOrders" runat="server"></asp:TextBox></td></tr>
        <tr><td>E-mail</td><td><asp:TextBox ID="txtEmail" runat="server"></asp:TextBox></td>
            <td>Opportunities</td><td><asp:TextBox ID="txtOpportunities" runat="server"></asp:TextBox></td></tr>
        <tr><td>TIN</td><td><asp:TextBox ID="txtTinNo" runat="server"></asp:TextBox></td>
            <td>Price List</td><td><asp:DropDownList ID="cboPriceList" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Consolidating BP</td><td><asp:TextBox ID="txtConsolidatingBP" runat="server"></asp:TextBox></td>
            <td>Tax Status</td><td><asp:DropDownList ID="cboTaxStatus" runat="server">
                <asp:ListItem Value="L" Text="Liable"></asp:ListItem>
                <asp:ListItem Value="E" Text="Exempt"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Tax Code</td><td><asp:DropDownList ID="cboTaxGroupCode" runat="server"></asp:DropDownList>
                <asp:TextBox ID="txtTaxGroupName" runat="server" ReadOnly="true" Visible="false"></asp:TextBox></td>
            <td></td><td><asp:CheckBox ID="chkSubjectToWithHoldingTax" runat="server" Text="Subject to withholding tax" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnRecon" runat="server" Text="Reconciliation" />
    </p>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this vendor?" />

    <%-- message pop-up --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label>
            <asp:LinkButton ID="LinkButton1" runat="server" CssClass="float-right noloader" OnClientClick="ajt.hide(this.parentNode.parentNode.id); return false;">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" Text="OK" CssClass="noloader"></asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" Text="OK" CssClass="noloader" Visible="false"></asp:LinkButton></p>
    </asp:Panel>

    <%-- yes/no pop-up --%>
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlPopup" CancelControlID="btnNo" />
    <asp:Panel ID="pnlPopup" runat="server" CssClass="modal-content">
        <p>Are you sure?</p>
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
        <asp:Button ID="btnNo" runat="server" Text="No" />
    </asp:Panel>
</asp:Content>
