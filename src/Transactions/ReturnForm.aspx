<%@ Page Title="Return Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReturnForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .popup { background: #fff; border: 1px solid #888; padding: 10px 14px; min-width: 360px; }
    </style>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>Status: <asp:Label ID="lblStatus" runat="server"></asp:Label></p>
    <table class="form">
        <tr><td>Trans. No.</td><td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
            <td>Date</td><td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>CM No.</td><td><asp:TextBox ID="txtCMNo" runat="server"></asp:TextBox></td>
            <td>Refund Payment Type</td><td><asp:DropDownList ID="cboPayType" runat="server"></asp:DropDownList></td></tr>
    </table>

    <h4>Pieces returned</h4>
    <p>Serial No. <asp:TextBox ID="txtSerialNo" runat="server"></asp:TextBox> <asp:Button ID="btnAddItem" runat="server" Text="Add" /></p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No items.">
        <Columns>
            <asp:BoundField DataField="serno" HeaderText="Serial No." />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:BoundField DataField="saleno" HeaderText="Sale No." />
            <asp:BoundField DataField="linettl" HeaderText="Sale Total" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemove" runat="server" Text="Remove" CommandArgument='<%# Eval("serno") %>' OnClick="DeleteRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <table class="form">
        <tr><td>Cancelled Amount</td><td><asp:TextBox ID="txtCancelAmount" runat="server"></asp:TextBox></td></tr>
        <tr><td>Cash Out</td><td><asp:TextBox ID="txtCashOut" runat="server"></asp:TextBox></td></tr>
        <tr><td>Total Refund</td><td><asp:TextBox ID="txtTotalRefund" runat="server"></asp:TextBox></td></tr>
    </table>
    <p>Reason <asp:TextBox ID="txtReason" runat="server"></asp:TextBox></p>

    <p>
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <div style="display: none"><asp:Button ID="btnMessagePopupTargetButton" runat="server" Text="" /></div>
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlMessageBox" OkControlID="btnOk" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="popup">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label></h5>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" CssClass="noloader">OK</asp:LinkButton></p>
    </asp:Panel>
</asp:Content>
