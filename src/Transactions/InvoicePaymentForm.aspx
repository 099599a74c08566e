<%@ Page Title="Cash Sales" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.InvoicePaymentForm" %>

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
        <tr><td>Invoice No.</td><td><asp:TextBox ID="txtInvoiceNo" runat="server"></asp:TextBox></td>
            <td>OR No.</td><td><asp:TextBox ID="txtOrNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Payment Type</td><td><asp:DropDownList ID="cboPaymentType" runat="server"></asp:DropDownList></td>
            <td>Sales Person</td><td><asp:DropDownList ID="cboSalesPerson" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Customer No.</td><td><asp:TextBox ID="txtCustomerCode" runat="server"></asp:TextBox></td>
            <td>Name</td><td><asp:TextBox ID="txtCustomerName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Address</td><td><asp:TextBox ID="txtCustomerAddress" runat="server"></asp:TextBox></td>
            <td>E-mail</td><td><asp:TextBox ID="txtCustomerEmail" runat="server"></asp:TextBox></td></tr>
        <tr><td>Plan</td><td><asp:TextBox ID="txtCustomerPlan" runat="server"></asp:TextBox></td>
            <td>SIM Card</td><td><asp:TextBox ID="txtCustomerSimcard" runat="server"></asp:TextBox></td></tr>
    </table>

    <h4>Items <asp:LinkButton ID="AddItemLink" runat="server" CssClass="noloader">Add Item</asp:LinkButton></h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnSelectedIndexChanged="OnSelectedIndexChanged" EmptyDataText="No items.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Edit" />
            <asp:BoundField DataField="serno" HeaderText="Serial No." />
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:BoundField DataField="qty" HeaderText="Qty" DataFormatString="{0:0}" />
            <asp:BoundField DataField="price" HeaderText="Price" />
            <asp:BoundField DataField="discount" HeaderText="Discount" />
            <asp:BoundField DataField="linettl" HeaderText="Total" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemove" runat="server" Text="Remove" CommandArgument='<%# Eval("itemcd") %>' OnClick="DeleteRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <table class="form">
        <tr><td>Vatable</td><td><asp:Label ID="lblVatable" runat="server"></asp:Label></td>
            <td>VAT</td><td><asp:Label ID="lblVat" runat="server"></asp:Label></td>
            <td>Total Due</td><td><b><asp:Label ID="lblTotalDue" runat="server"></asp:Label></b></td></tr>
    </table>
    <p>Remarks <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="2" Columns="60"></asp:TextBox></p>

    <h4>Payments <asp:LinkButton ID="AddPaymentLink" runat="server" CssClass="noloader">Add Payment</asp:LinkButton></h4>
    <asp:GridView ID="gridPaylist" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No payments.">
        <Columns>
            <asp:BoundField DataField="payno" HeaderText="Pay No." />
            <asp:BoundField DataField="paytype" HeaderText="Payment Type" />
            <asp:BoundField DataField="payamnt" HeaderText="Amount" />
            <asp:BoundField DataField="transcode" HeaderText="Approval Code" />
            <asp:BoundField DataField="isbank" HeaderText="Issuing Bank" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemovePay" runat="server" Text="Remove" CommandArgument='<%# Eval("paytype") %>' OnClick="DeletePayRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <table class="form">
        <tr><td>Discount Approved By</td><td><asp:TextBox ID="txtDiscountApprovedBy" runat="server"></asp:TextBox></td></tr>
        <tr><td>Amount Due</td><td><asp:TextBox ID="txtAmountdue" runat="server"></asp:TextBox></td></tr>
        <tr><td>Amount Received</td><td><asp:TextBox ID="txtAmountReceived" runat="server" AutoPostBack="true"></asp:TextBox></td></tr>
        <tr><td>Change</td><td><asp:TextBox ID="txtChange" runat="server"></asp:TextBox></td></tr>
        <tr><td>Amount Paid</td><td><asp:TextBox ID="txtAmountPaid" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
    </table>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="window.open('Printpage.aspx?m=ip&id=' + encodeURIComponent(ctl('txtTransNo').value), '_blank'); return false;" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <ajaxToolkit:ModalPopupExtender ID="ModalPopupExtender1" runat="server" TargetControlID="AddItemLink" PopupControlID="Panel1" CancelControlID="btnAddItemClose" />
    <asp:Panel ID="Panel1" runat="server" CssClass="popup">
        <h5>Item</h5>
        <table class="form">
            <tr><td>Serial No.</td><td><asp:TextBox ID="txtSerialNo" runat="server"></asp:TextBox></td></tr>
            <tr><td>Item Code</td><td><asp:TextBox ID="txtCode" runat="server"></asp:TextBox></td></tr>
            <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></td></tr>
            <tr><td>Qty</td><td><asp:TextBox ID="txtQty" runat="server" Text="1" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Price</td><td><asp:TextBox ID="txtPrice" runat="server"></asp:TextBox></td></tr>
            <tr><td>Discount</td><td><asp:TextBox ID="txtDiscount" runat="server" AutoPostBack="true"></asp:TextBox></td></tr>
            <tr><td>Total</td><td><asp:TextBox ID="txtTotal" runat="server"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnAddItem" runat="server" Text="Add" /> <input type="button" id="btnAddItemClose" value="Close" />
    </asp:Panel>

    <ajaxToolkit:ModalPopupExtender ID="ModalPopupExtender2" runat="server" TargetControlID="AddPaymentLink" PopupControlID="Panel2" CancelControlID="btnAddPaymentClose" />
    <asp:Panel ID="Panel2" runat="server" CssClass="popup">
        <h5>Payment</h5>
        <table class="form">
            <tr><td>Payment Type</td><td><asp:DropDownList ID="cboDivPaymentType" runat="server"></asp:DropDownList></td></tr>
            <tr><td>Amount</td><td><asp:TextBox ID="txtPayAmount" runat="server"></asp:TextBox></td></tr>
            <tr><td>Approval Code</td><td><asp:TextBox ID="txtApprovalCode" runat="server"></asp:TextBox></td></tr>
            <tr><td>Issuing Bank</td><td><asp:TextBox ID="txtIssuingBank" runat="server"></asp:TextBox></td></tr>
            <tr><td>Check Branch</td><td><asp:TextBox ID="txtCheckBranch" runat="server"></asp:TextBox></td></tr>
            <tr><td>Check Date / GC Valid Until</td><td><asp:TextBox ID="txtDtCheck" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="txtDtCheck_CalendarExtender" runat="server" TargetControlID="txtDtCheck" Format="MM/dd/yyyy" /></td></tr>
        </table>
        <asp:Button ID="btnAddPayment" runat="server" Text="Add" /> <input type="button" id="btnAddPaymentClose" value="Close" />
    </asp:Panel>

    <%-- confirmation boxes the page declares (not used by its code) --%>
    <div style="display: none">
        <asp:Panel ID="pnlPopup" runat="server"><asp:Button ID="btnYes" runat="server" Text="Yes" /><asp:Button ID="btnNo" runat="server" Text="No" /></asp:Panel>
        <asp:Panel ID="pnlPopups" runat="server"><asp:Button ID="btnYess" runat="server" Text="Yes" /><asp:Button ID="btnNos" runat="server" Text="No" /></asp:Panel>
        <asp:Button ID="btnMessagePopupTargetButton" runat="server" Text="" />
    </div>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnYes" ConfirmText="Are you sure?" />
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnYes" PopupControlID="pnlPopup" CancelControlID="btnNo" />
    <ajaxToolkit:ConfirmButtonExtender ID="cbes" runat="server" TargetControlID="btnYess" ConfirmText="Are you sure?" />
    <ajaxToolkit:ModalPopupExtender ID="mpes" runat="server" TargetControlID="btnYess" PopupControlID="pnlPopups" CancelControlID="btnNos" />

    <%-- the page's message box (ShowPopupMessage) --%>
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlMessageBox" OkControlID="btnOk" CancelControlID="LinkButton1" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="popup">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label> <asp:LinkButton ID="LinkButton1" runat="server" CssClass="noloader">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" CssClass="noloader">OK</asp:LinkButton> <asp:LinkButton ID="btnOk2" runat="server" CssClass="noloader" OnClientClick="ajt.hide(ctl('pnlMessageBox').id); ajt.show(ctl('Panel2').id); return false;">OK</asp:LinkButton></p>
    </asp:Panel>
</asp:Content>
