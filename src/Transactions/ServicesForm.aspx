<%@ Page Title="Service Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServicesForm" %>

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
        <tr><td colspan="4"><b>Unit</b> <asp:LinkButton ID="AddItemLink" runat="server" CssClass="noloader">Select unit by serial no.</asp:LinkButton></td></tr>
        <tr><td>Serial No.</td><td><asp:TextBox ID="txtRtnSerialNo" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Item</td><td><asp:TextBox ID="txtRtnCode" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtRtnDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td colspan="4"><b>Sale</b></td></tr>
        <tr><td>Date Sold</td><td><asp:TextBox ID="lblTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="lblTransDate_CalendarExtender" runat="server" TargetControlID="lblTransDate" Format="MM/dd/yyyy" /></td>
            <td>Sale No.</td><td><asp:TextBox ID="lblTransNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Invoice No.</td><td><asp:TextBox ID="lblInvNo" runat="server"></asp:TextBox></td>
            <td>OR No.</td><td><asp:TextBox ID="lblOrNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Customer</td><td><asp:TextBox ID="lblCustCode" runat="server"></asp:TextBox></td>
            <td>Name</td><td><asp:TextBox ID="lblCustName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Plan</td><td><asp:TextBox ID="lblPlan" runat="server"></asp:TextBox></td>
            <td>SIM Card</td><td><asp:TextBox ID="lblSimCard" runat="server"></asp:TextBox></td></tr>
        <tr><td colspan="4"><b>Contact</b></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtContactName" runat="server"></asp:TextBox></td>
            <td>Address</td><td><asp:TextBox ID="txtContactAddress" runat="server"></asp:TextBox></td></tr>
        <tr><td>Tel. No.</td><td><asp:TextBox ID="txtContactTelNo" runat="server"></asp:TextBox></td>
            <td>E-mail</td><td><asp:TextBox ID="txtContactEmail" runat="server"></asp:TextBox></td></tr>
        <tr><td>Remarks</td><td colspan="3"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox></td></tr>
    </table>

    <h4>Tasks</h4>
    <p>Next task no. <asp:TextBox ID="txtTaskNo" runat="server" ReadOnly="true"></asp:TextBox>
        <asp:Button ID="btnAssess" runat="server" Text="Assess" />
        <asp:Button ID="btnTransfer" runat="server" Text="Transfer" />
        <asp:Button ID="btnReceived" runat="server" Text="Receive" />
        <asp:Button ID="btnRelease" runat="server" Text="Release" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnSelectedIndexChanged="OnSelectedIndexChanged" EmptyDataText="No tasks.">
        <Columns>
            <asp:BoundField DataField="stat" HeaderText="Task" />
            <asp:BoundField DataField="taskNo" HeaderText="Task No." />
            <asp:BoundField DataField="taskDate" HeaderText="Date" />
            <asp:BoundField DataField="taskOwner" HeaderText="By" />
            <asp:BoundField DataField="taskNote" HeaderText="Notes" />
        </Columns>
    </asp:GridView>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <ajaxToolkit:ModalPopupExtender ID="MPEASSESS" runat="server" TargetControlID="btnAssess" PopupControlID="PanelAsses" CancelControlID="btnAssessClose" BackgroundCssClass="" />
    <asp:Panel ID="PanelAsses" runat="server" CssClass="popup">
        <h5>Assessment</h5>
        <table class="form">
            <tr><td>Task No.</td><td><asp:TextBox ID="txtAssessTaskNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Inspected By</td><td><asp:TextBox ID="txtAssessInspectedBy" runat="server"></asp:TextBox></td></tr>
            <tr><td>Notes</td><td><asp:TextBox ID="txtAssessNotes" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnAssessOk" runat="server" Text="OK" /> <input type="button" id="btnAssessClose" value="Close" />
    </asp:Panel>

    <ajaxToolkit:ModalPopupExtender ID="MPETransfer" runat="server" TargetControlID="btnTransfer" PopupControlID="PanelTransfer" CancelControlID="btnTransferClose" />
    <asp:Panel ID="PanelTransfer" runat="server" CssClass="popup">
        <h5>Transfer</h5>
        <table class="form">
            <tr><td>Task No.</td><td><asp:TextBox ID="txtTransferTaskNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Delivery Person</td><td><asp:TextBox ID="txtTransferDeliveryPerson" runat="server"></asp:TextBox></td></tr>
            <tr><td>To Branch</td><td><asp:DropDownList ID="cboTransferToBranch" runat="server"></asp:DropDownList></td></tr>
            <tr><td>Notes</td><td><asp:TextBox ID="txtTransferNotes" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnTransferOk" runat="server" Text="OK" /> <input type="button" id="btnTransferClose" value="Close" />
    </asp:Panel>

    <ajaxToolkit:ModalPopupExtender ID="MPEReceived" runat="server" TargetControlID="btnReceived" PopupControlID="PanelReceived" CancelControlID="btnReceivedClose" />
    <asp:Panel ID="PanelReceived" runat="server" CssClass="popup">
        <h5>Receive</h5>
        <table class="form">
            <tr><td>Task No.</td><td><asp:TextBox ID="txtReceivedTaskNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>From Branch</td><td><asp:DropDownList ID="cboReceivedFromBranch" runat="server"></asp:DropDownList></td></tr>
            <tr><td>Received By</td><td><asp:TextBox ID="txtReceivedReceivedBy" runat="server"></asp:TextBox></td></tr>
            <tr><td>Notes</td><td><asp:TextBox ID="txtReceivedNotes" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnReceivedOK" runat="server" Text="OK" /> <input type="button" id="btnReceivedClose" value="Close" />
    </asp:Panel>

    <ajaxToolkit:ModalPopupExtender ID="MPERelease" runat="server" TargetControlID="btnRelease" PopupControlID="PanelRelease" CancelControlID="btnReleaseClose" />
    <asp:Panel ID="PanelRelease" runat="server" CssClass="popup">
        <h5>Release</h5>
        <table class="form">
            <tr><td>Task No.</td><td><asp:TextBox ID="txtReleaseTaskNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Released By</td><td><asp:TextBox ID="txtReleaseReleaseBy" runat="server"></asp:TextBox></td></tr>
            <tr><td>Received By</td><td><asp:TextBox ID="txtReleaseReceivedBy" runat="server"></asp:TextBox></td></tr>
            <tr><td>Notes</td><td><asp:TextBox ID="txtReleaseNotes" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnReleaseOK" runat="server" Text="OK" /> <input type="button" id="btnReleaseClose" value="Close" />
    </asp:Panel>

    <ajaxToolkit:ModalPopupExtender ID="ModalPopupExtender1" runat="server" TargetControlID="AddItemLink" PopupControlID="Panel1" CancelControlID="btnAddItemClose" />
    <asp:Panel ID="Panel1" runat="server" CssClass="popup">
        <h5>Unit</h5>
        <table class="form">
            <tr><td>Serial No.</td><td><asp:TextBox ID="txtSerialNo" runat="server" AutoPostBack="true"></asp:TextBox></td></tr>
            <tr><td>Item Code</td><td><asp:TextBox ID="txtCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnAddItem" runat="server" Text="Add" /> <input type="button" id="btnAddItemClose" value="Close" />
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
        <p><asp:LinkButton ID="btnOk" runat="server" CssClass="noloader">OK</asp:LinkButton></p>
    </asp:Panel>
</asp:Content>
