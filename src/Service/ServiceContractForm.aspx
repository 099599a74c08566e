<%@ Page Title="Service Contract" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceContractForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .tabs a { padding: 4px 10px; border: 1px solid #b2dfdb; margin-right: 2px; text-decoration: none; }
        .tabs a.active { background: #e0f2f1; font-weight: bold; }
        .tab { display: none; padding-top: 6px; }
    </style>
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        // The open tab is kept in hidTAB, so that it stays open after a postback.
        function SelectTab(name) { ctl('hidTAB').value = name; ShowTab(); return false; }
        function ShowTab() {
            WhenReady(function () {
                var name = ctl('hidTAB').value || 'General';
                var tabs = document.querySelectorAll('.tab');
                for (var i = 0; i < tabs.length; i++) tabs[i].style.display = tabs[i].id === 'tab' + name ? 'block' : 'none';
                var links = document.querySelectorAll('.tabs a');
                for (var j = 0; j < links.length; j++) links[j].className = links[j].getAttribute('data-tab') === name ? 'noloader active' : 'noloader';
            });
        }
        ShowTab();
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:HiddenField ID="hidTAB" runat="server" />
    <table class="form">
        <tr><td>Customer</td><td><asp:TextBox ID="txtBpCode" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Contract No.</td><td><asp:TextBox ID="txtContractNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Name</td><td><asp:TextBox ID="txtBPName" runat="server"></asp:TextBox></td>
            <td>Start Date</td><td><asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Contact Person</td><td><asp:DropDownList ID="cboContactPerson" runat="server"></asp:DropDownList></td>
            <td>End Date</td><td><asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtEndDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Telephone</td><td><asp:TextBox ID="txtTelephone" runat="server"></asp:TextBox></td>
            <td>Termination Date</td><td><asp:TextBox ID="txtTerminationDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtTerminationDate" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server"></asp:TextBox></td>
            <td>PMS Visit</td><td><asp:DropDownList ID="cboVisit" runat="server">
                <asp:ListItem Value="M" Text="Monthly"></asp:ListItem>
                <asp:ListItem Value="Q" Text="Quarterly"></asp:ListItem>
                <asp:ListItem Value="S" Text="Semi-Annual"></asp:ListItem>
                <asp:ListItem Value="A" Text="Annual"></asp:ListItem>
            </asp:DropDownList> No. of Visits <asp:TextBox ID="txtVisit" runat="server" Columns="4"></asp:TextBox></td></tr>
    </table>
    <p class="tabs">
        <a href="#" data-tab="General" class="noloader" onclick="return SelectTab('General');">General</a>
        <a href="#" data-tab="Coverage" class="noloader" onclick="return SelectTab('Coverage');">Coverage</a>
        <a href="#" data-tab="Items" class="noloader" onclick="return SelectTab('Items');">Items</a>
        <a href="#" data-tab="Calls" class="noloader" onclick="return SelectTab('Calls');">Service Calls</a>
        <a href="#" data-tab="PMS" class="noloader" onclick="return SelectTab('PMS');">PMS</a>
    </p>
    <div id="tabGeneral" class="tab" style="display: block">
    <table class="form">
        <tr><td>Service Type</td><td><asp:DropDownList ID="cboServiceType" runat="server">
                <asp:ListItem Value="R" Text="Regular"></asp:ListItem>
                <asp:ListItem Value="W" Text="Warranty"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Status</td><td><asp:DropDownList ID="cboStatus" runat="server">
                <asp:ListItem Value="A" Text="Approved"></asp:ListItem>
                <asp:ListItem Value="O" Text="On Hold"></asp:ListItem>
                <asp:ListItem Value="D" Text="Draft"></asp:ListItem>
                <asp:ListItem Value="T" Text="Terminated"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Contract Type</td><td><asp:DropDownList ID="cboContractType" runat="server">
                <asp:ListItem Value="C" Text="Customer"></asp:ListItem>
                <asp:ListItem Value="I" Text="Item Group"></asp:ListItem>
                <asp:ListItem Value="S" Text="Serial Number"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Owner</td><td><asp:DropDownList ID="cboHandledBy" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Template</td><td><asp:DropDownList ID="cboTemplate" runat="server"></asp:DropDownList></td>
            <td><asp:CheckBox ID="chkRenewal" runat="server" Text="Renewal" /></td><td></td></tr>
        <tr><td>Response Time</td><td><asp:TextBox ID="txtResponseTime" runat="server" Columns="4"></asp:TextBox>
                <asp:DropDownList ID="cboResponseTime" runat="server">
                <asp:ListItem Value="H" Text="Hours"></asp:ListItem>
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Reminder</td><td><asp:TextBox ID="txtReminder" runat="server" Columns="4"></asp:TextBox>
                <asp:DropDownList ID="cboReminder" runat="server">
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
                <asp:ListItem Value="W" Text="Weeks"></asp:ListItem>
                <asp:ListItem Value="M" Text="Months"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Resolution Time</td><td><asp:TextBox ID="txtResolutionTime" runat="server" Columns="4"></asp:TextBox>
                <asp:DropDownList ID="cboResolutionTime" runat="server">
                <asp:ListItem Value="H" Text="Hours"></asp:ListItem>
                <asp:ListItem Value="D" Text="Days"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Active Items</td><td><asp:TextBox ID="txtActiveItems" runat="server"></asp:TextBox></td></tr>
        <tr><td>Remarks</td><td colspan="3"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox></td></tr>
        <tr><td>Template Remarks</td><td colspan="3"><asp:TextBox ID="txtContractTemplateRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60"></asp:TextBox></td></tr>
    </table>
    </div>
    <div id="tabCoverage" class="tab">
    <table class="form">
        <tr><th>Day</th><th>Start</th><th>End</th></tr>
        <tr><td><asp:CheckBox ID="chkMonday" runat="server" Text="Monday" /></td><td><asp:TextBox ID="txtMondayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtMondayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkTuesday" runat="server" Text="Tuesday" /></td><td><asp:TextBox ID="txtTuesdayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtTuesdayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkWednesday" runat="server" Text="Wednesday" /></td><td><asp:TextBox ID="txtWednesdayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtWednesdayend" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkThursday" runat="server" Text="Thursday" /></td><td><asp:TextBox ID="txtThursdayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtThursdayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkFriday" runat="server" Text="Friday" /></td><td><asp:TextBox ID="txtFridayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtFridayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkSaturday" runat="server" Text="Saturday" /></td><td><asp:TextBox ID="txtSaturdayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtSaturdayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td><asp:CheckBox ID="chkSunday" runat="server" Text="Sunday" /></td><td><asp:TextBox ID="txtSundayStart" runat="server" placeholder="HH:mm"></asp:TextBox></td><td><asp:TextBox ID="txtSundayEnd" runat="server" placeholder="HH:mm"></asp:TextBox></td></tr>
        <tr><td colspan="3"><asp:CheckBox ID="chkHoliday" runat="server" Text="Include Holidays" />
            <asp:CheckBox ID="chkParts" runat="server" Text="Parts" />
            <asp:CheckBox ID="chkLabor" runat="server" Text="Labor" />
            <asp:CheckBox ID="chkTravel" runat="server" Text="Travel" /></td></tr>
    </table>
    </div>
    <div id="tabItems" class="tab">
    <asp:GridView ID="gridItem" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound" EmptyDataText="No items.">
        <Columns>
            <asp:TemplateField HeaderText="Line"><ItemTemplate><asp:Label ID="lblRowLine" runat="server" Text='<%# Eval("line") %>'></asp:Label></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="manufSN" HeaderText="Mfr. Serial No." />
            <asp:BoundField DataField="internalSN" HeaderText="Serial No." />
            <asp:BoundField DataField="itemCode" HeaderText="Item Code" />
            <asp:BoundField DataField="itemName" HeaderText="Item Name" />
            <asp:TemplateField HeaderText="Start Date"><ItemTemplate><asp:TextBox ID="txtRowStartDate" runat="server" Text='<%# Eval("StartDate") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="End Date"><ItemTemplate><asp:TextBox ID="txtRowEndDate" runat="server" Text='<%# Eval("EndDate") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Termination Date"><ItemTemplate><asp:TextBox ID="txtRowTermDate" runat="server" Text='<%# Eval("TermDate") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
    </div>
    <div id="tabCalls" class="tab">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No service calls.">
        <Columns>
            <asp:BoundField DataField="callID" HeaderText="Call ID" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date" />
            <asp:BoundField DataField="subject" HeaderText="Subject" />
            <asp:BoundField DataField="internalSN" HeaderText="Serial No." />
            <asp:BoundField DataField="itemName" HeaderText="Item" />
            <asp:BoundField DataField="status" HeaderText="Status" />
        </Columns>
    </asp:GridView>
    </div>
    <div id="tabPMS" class="tab">
    <asp:GridView ID="gridPMS" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No preventive maintenance calls.">
        <Columns>
            <asp:BoundField DataField="callID" HeaderText="Call ID" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date" />
            <asp:BoundField DataField="subject" HeaderText="Subject" />
            <asp:BoundField DataField="status" HeaderText="Status" />
        </Columns>
    </asp:GridView>
    </div>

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
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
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
                    <asp:BoundField DataField="itemcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itemname" HeaderText="Item Name" />
                    <asp:BoundField DataField="internalSN" HeaderText="Serial No." />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvItemList" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
