<%@ Page Title="Expense Type Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ExpenseTypeForm" %>

<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Code</td><td><asp:TextBox ID="txtCode" runat="server" MaxLength="20"></asp:TextBox></td></tr>
        <tr><td>Description</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkHold" runat="server" Text="On Hold" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
    <%-- message pop-up (ShowPopupMessage) --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" Text="" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content" style="display: none">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label>
            <asp:LinkButton ID="LinkButton1" runat="server" CssClass="noloader float-right" OnClientClick="ajt.hide(this.parentNode.parentNode.id); return false;">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <p><asp:Label ID="lblMessagePopupText" runat="server"></asp:Label></p>
        <p><asp:LinkButton ID="btnOk" runat="server" CssClass="noloader">OK</asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" CssClass="noloader">OK</asp:LinkButton></p>
    </asp:Panel>
</asp:Content>
