<%@ Page Title="Customer Address" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.CustomerAddressForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .completion { background: #fff; border: 1px solid #999; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="form">
        <tr><td>Address Type</td><td><asp:DropDownList ID="cboAdresType" runat="server"><asp:ListItem Value="B" Text="Bill To"></asp:ListItem><asp:ListItem Value="S" Text="Ship To"></asp:ListItem></asp:DropDownList></td></tr>
        <tr><td>Block</td><td><asp:TextBox ID="txtBlock" runat="server"></asp:TextBox></td></tr>
        <tr><td>Street</td><td><asp:TextBox ID="txtStreet" runat="server"></asp:TextBox></td></tr>
        <tr><td>City</td><td><asp:TextBox ID="txtCity" runat="server"></asp:TextBox></td></tr>
        <tr><td>Find City</td><td><asp:TextBox ID="cboCity" runat="server" AutoPostBack="true" OnTextChanged="cboCity_TextChanged" placeholder="Type a city"></asp:TextBox>
                <ajaxToolkit:AutoCompleteExtender ID="AutoCompleteExtender1" runat="server" TargetControlID="cboCity"
                    ServiceMethod="SearchCityAddress" MinimumPrefixLength="1" CompletionSetCount="20" CompletionInterval="300"
                    CompletionListCssClass="completion" /></td></tr>
        <tr><td>Zip Code</td><td><asp:DropDownList ID="cboZipcode" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboZipcode_SelectedIndexChanged"></asp:DropDownList> <asp:TextBox ID="txtZipcode" runat="server"></asp:TextBox></td></tr>
        <tr><td>State</td><td><asp:TextBox ID="txtState" runat="server"></asp:TextBox></td></tr>
        <tr><td>Country</td><td><asp:TextBox ID="txtCountry" runat="server"></asp:TextBox></td></tr>
        <tr><td>Address</td><td><asp:TextBox ID="txtAddress" runat="server" Width="360px"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this address?" />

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
