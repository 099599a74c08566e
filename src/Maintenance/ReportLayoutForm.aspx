<%@ Page Title="Report Layout Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReportLayoutForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Layout ID</td><td><asp:TextBox ID="txtID" runat="server"></asp:TextBox></td></tr>
        <tr><td>Layout Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Module</td><td><asp:DropDownList ID="cboModule" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Author</td><td><asp:TextBox ID="txtAuthor" runat="server"></asp:TextBox></td></tr>
        <tr><td>Report Type</td><td><asp:DropDownList ID="cboReportType" runat="server">
                <asp:ListItem Value="L" Text="Layout"></asp:ListItem>
                <asp:ListItem Value="R" Text="Report"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Document Type</td><td><asp:DropDownList ID="cboDocType" runat="server">
                <asp:ListItem Value="I" Text="Item"></asp:ListItem>
                <asp:ListItem Value="S" Text="Service"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Stored Procedure</td><td><asp:TextBox ID="txtSPName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Crystal Report Name</td><td><asp:TextBox ID="txtCrystalReportName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Crystal Report Path</td><td><asp:TextBox ID="txtCrystalReportPath" runat="server" placeholder="~/Reports/Sales/SalesOrderReport.rpt"></asp:TextBox></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete this layout?" />
    </p>

    <%-- message pop-up (ShowPopupMessage) --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" Style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content" Style="display: none">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label></h5>
        <p><asp:Label ID="lblMessagePopupText" runat="server"></asp:Label></p>
        <p><asp:LinkButton ID="btnOk" runat="server" CssClass="noloader">OK</asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" CssClass="noloader" Visible="false">OK</asp:LinkButton></p>
    </asp:Panel>
</asp:Content>
