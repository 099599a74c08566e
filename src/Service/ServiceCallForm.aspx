<%@ Page Title="Service Call" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceCallForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divActivity'); }
        function HideEditPop() { HidePopup('divActivity'); }
        function ShowEditPop2() { ShowPopup('divSerial'); }
        function HideEditPop2() { HidePopup('divSerial'); }
        function ShowActivityPop() { ShowEditPop(); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%">
    <table class="form">
        <tr><td>Service Call Type</td><td><asp:DropDownList ID="cboServiceCallType" runat="server"></asp:DropDownList></td>
            <td>Call ID</td><td><asp:TextBox ID="txtCallID" runat="server"></asp:TextBox></td></tr>
        <tr><td>Customer</td><td><asp:TextBox ID="txtBpCode" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Status</td><td><asp:DropDownList ID="cboStatus" runat="server">
                <asp:ListItem Value="0" Text="Open"></asp:ListItem>
                <asp:ListItem Value="1" Text="Pending"></asp:ListItem>
                <asp:ListItem Value="2" Text="Closed"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtBpName" runat="server"></asp:TextBox></td>
            <td>PMS</td><td><asp:CheckBox ID="chkPMS" runat="server" /></td></tr>
        <tr><td>Address</td><td><asp:TextBox ID="txtServiceCallCustomerAddress" runat="server"></asp:TextBox>
                <asp:DropDownList ID="cboServiceCallCustomerAddress" runat="server"></asp:DropDownList></td>
            <td>Created On</td><td><asp:TextBox ID="txtCreatedOn" runat="server"></asp:TextBox></td></tr>
        <tr><td>Contact Person</td><td><asp:TextBox ID="txtContactPerson" runat="server"></asp:TextBox></td>
            <td>Priority</td><td><asp:DropDownList ID="cboPriority" runat="server">
                <asp:ListItem Value="L" Text="Low"></asp:ListItem>
                <asp:ListItem Value="M" Text="Medium"></asp:ListItem>
                <asp:ListItem Value="H" Text="High"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Telephone</td><td><asp:TextBox ID="txtTelephone" runat="server"></asp:TextBox></td>
            <td>Closed On</td><td><asp:TextBox ID="txtClosedOn" runat="server"></asp:TextBox></td></tr>
        <tr><td>BP Ref. No.</td><td><asp:TextBox ID="txtBpRefNo" runat="server"></asp:TextBox></td>
            <td>Contract No.</td><td><asp:TextBox ID="txtContractNo" runat="server"></asp:TextBox>
                <a href="#" class="noloader" onclick="ShowSearchItem(); return false;">Equipment</a></td></tr>
        <tr><td>Subject</td><td><asp:TextBox ID="txtSubject" runat="server"></asp:TextBox></td>
            <td>End Date</td><td><asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox></td></tr>
        <tr><td>Amount to Collect</td><td><asp:TextBox ID="txtAmountCollect" runat="server"></asp:TextBox></td>
            <td>Origin</td><td><asp:DropDownList ID="cboOrigin" runat="server">
                <asp:ListItem Value="T" Text="Telephone"></asp:ListItem>
                <asp:ListItem Value="E" Text="E-Mail"></asp:ListItem>
                <asp:ListItem Value="W" Text="Walk-in"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td><asp:CheckBox ID="chkHandleBy" runat="server" Text="Handled By" /></td><td><asp:DropDownList ID="cboHandledBy" runat="server"></asp:DropDownList></td>
            <td>Problem Type</td><td><asp:DropDownList ID="cboProblemType" runat="server"></asp:DropDownList></td></tr>
        <tr><td><asp:CheckBox ID="chkQueue" runat="server" Text="Queue" /></td><td><asp:TextBox ID="txtQueue" runat="server"></asp:TextBox></td>
            <td>Problem Subtype</td><td><asp:DropDownList ID="cboProblemSubType" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Technician</td><td><asp:TextBox ID="txtTechnician" runat="server"></asp:TextBox></td>
            <td>Call Type</td><td><asp:DropDownList ID="cboCallType" runat="server">
                <asp:ListItem Value="O" Text="On-site"></asp:ListItem>
                <asp:ListItem Value="C" Text="Carry-in"></asp:ListItem>
                <asp:ListItem Value="R" Text="Remote"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Response By</td><td><asp:TextBox ID="txtResponseByDate" runat="server"></asp:TextBox> <asp:TextBox ID="txtResponseByTime" runat="server"></asp:TextBox></td>
            <td>Resolution By</td><td><asp:TextBox ID="txtResolutionDate" runat="server"></asp:TextBox> <asp:TextBox ID="txtResolutionTime" runat="server"></asp:TextBox></td></tr>
        <tr><td>Responded On</td><td><asp:TextBox ID="txtResponseOnDate" runat="server"></asp:TextBox> <asp:TextBox ID="txtResponseOnTime" runat="server"></asp:TextBox></td>
            <td>Resolved On</td><td><asp:TextBox ID="txtResolutionOnDate" runat="server"></asp:TextBox> <asp:TextBox ID="txtResolutionOnTime" runat="server"></asp:TextBox></td></tr>
        <tr><td>Remarks</td><td colspan="3"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox></td></tr>
    </table>
    </td>
    <td id="tdUDF" runat="server" style="width: 25%"><asp:Panel ID="pnlUDF" runat="server"></asp:Panel></td>
    </tr></table>

    <h4>Activities</h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No activities.">
        <Columns>
            <asp:BoundField DataField="dtAdded" HeaderText="Date Added" />
            <asp:BoundField DataField="usernm" HeaderText="Assigned To" />
            <asp:BoundField DataField="schedDate" HeaderText="Schedule" />
            <asp:BoundField DataField="status" HeaderText="Status" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkView" runat="server" Text="View" CommandArgument='<%# Eval("activityID") %>' OnClick="ViewRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddActivity" runat="server" Text="Add Activity" OnClientClick="ShowEditPop(); return false;" />

    <h4>Resolution</h4>
    <asp:TextBox ID="txtResolution" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox>

    <h4>Equipment</h4>
    <asp:GridView ID="gvList2" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No equipment.">
        <Columns>
            <asp:BoundField DataField="dtAdded" HeaderText="Date Added" />
            <asp:BoundField DataField="internalSN" HeaderText="Serial No." />
            <asp:BoundField DataField="itemCode" HeaderText="Item Code" />
            <asp:BoundField DataField="itemName" HeaderText="Item Name" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemove" runat="server" Text="Remove" CommandArgument='<%# Eval("itemCode") %>' OnClick="DeleteRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddSerials" runat="server" Text="Add Serial" OnClientClick="ShowEditPop2(); return false;" />

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnClose" runat="server" Text="Close" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>

    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Search Customer</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="customerCode" HeaderText="Code" />
                    <asp:BoundField DataField="custmrName" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Equipment</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Item Name" />
                    <asp:BoundField DataField="manufSN" HeaderText="Mfr. Serial No." />
                    <asp:BoundField DataField="serialNo" HeaderText="Serial No." />
                    <asp:BoundField DataField="contractID" HeaderText="Contract" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvItemList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divActivity" class="modal"><div class="modal-content">
        <h5>Activity</h5>
        <asp:Label ID="lblNote" runat="server" ForeColor="Red"></asp:Label>
        <table class="form">
            <tr><td>Assigned To</td><td><asp:DropDownList ID="cboAssignedTo" runat="server"></asp:DropDownList></td></tr>
            <tr><td>Details</td><td><asp:TextBox ID="txtDetials" runat="server" TextMode="MultiLine" Rows="3"></asp:TextBox></td></tr>
            <tr><td>Priority</td><td><asp:DropDownList ID="cboActivityPriority" runat="server">
                <asp:ListItem Value="L" Text="Low"></asp:ListItem>
                <asp:ListItem Value="M" Text="Medium"></asp:ListItem>
                <asp:ListItem Value="H" Text="High"></asp:ListItem>
            </asp:DropDownList></td></tr>
            <tr><td>Schedule</td><td><asp:TextBox ID="txtSchedule" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtSchedule" Format="MM/dd/yyyy" />
                <asp:TextBox ID="txtScheduleTime" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
            <tr><td>Status</td><td><asp:DropDownList ID="cboActivityStatus" runat="server">
                <asp:ListItem Value="0" Text="Open"></asp:ListItem>
                <asp:ListItem Value="1" Text="Pending"></asp:ListItem>
                <asp:ListItem Value="2" Text="Closed"></asp:ListItem>
            </asp:DropDownList></td></tr>
        </table>
        <p><asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideEditPop();" /></p>
    </div></div>

    <div id="divSerial" class="modal"><div class="modal-content">
        <h5>Equipment Serial</h5>
        <asp:Label ID="lblNote2" runat="server" ForeColor="Red"></asp:Label>
        <table class="form">
            <tr><td>Customer</td><td><asp:TextBox ID="txtSCustomer" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Serial No.</td><td><asp:DropDownList ID="cboSSerials" runat="server" AutoPostBack="true"></asp:DropDownList></td></tr>
            <tr><td>Item Code</td><td><asp:TextBox ID="txtSItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Item Name</td><td><asp:TextBox ID="txtSItemName" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        </table>
        <p><asp:Button ID="btnSaveEdit2" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideEditPop2();" /></p>
    </div></div>
</asp:Content>
