<%@ Page Title="Equipment Card" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.EquipmentCardForm" %>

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
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%">
    <table class="form">
        <tr><td>Mfr. Serial No.</td><td><asp:TextBox ID="txtMfrSerialNo" runat="server"></asp:TextBox></td>
            <td>Customer</td><td><asp:TextBox ID="txtBpCode" runat="server"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td></tr>
        <tr><td>Serial No.</td><td><asp:TextBox ID="txtSerialNo" runat="server"></asp:TextBox></td>
            <td>Name</td><td><asp:TextBox ID="txtBPName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Item</td><td><asp:TextBox ID="txtItemcode" runat="server"></asp:TextBox>
                <a id="lnkSearchItem" runat="server" href="#" class="noloader" onclick="ShowSearchItem(); return false;">Search</a></td>
            <td>Contact Person</td><td><asp:DropDownList ID="cboContactPerson" runat="server"><asp:ListItem Value="0" Text=""></asp:ListItem></asp:DropDownList></td></tr>
        <tr><td>Item Name</td><td><asp:TextBox ID="txtItemName" runat="server"></asp:TextBox></td>
            <td>Telephone</td><td><asp:TextBox ID="txtTelephone" runat="server"></asp:TextBox></td></tr>
        <tr><td>Status</td><td><asp:DropDownList ID="cboStatus" runat="server">
                <asp:ListItem Value="A" Text="Active"></asp:ListItem>
                <asp:ListItem Value="R" Text="Returned"></asp:ListItem>
                <asp:ListItem Value="T" Text="Terminated"></asp:ListItem>
                <asp:ListItem Value="L" Text="Loaned"></asp:ListItem>
                <asp:ListItem Value="I" Text="In Repair Lab"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Technician</td><td><asp:TextBox ID="txtTechician" runat="server"></asp:TextBox></td></tr>
        <tr><td>Territory</td><td><asp:TextBox ID="txtTerritory" runat="server"></asp:TextBox></td>
            <td>Warranty Template</td><td><a id="lnkWarrantyTemplate" runat="server" class="noloader" onserverclick="RedirectToWarranty"></a></td></tr>
        <tr><td colspan="4"><b>Address</b></td></tr>
        <tr><td>Street</td><td><asp:TextBox ID="txtStreet" runat="server"></asp:TextBox></td>
            <td>Building</td><td><asp:TextBox ID="txtBuilding" runat="server"></asp:TextBox></td></tr>
        <tr><td>Zip Code</td><td><asp:TextBox ID="txtZipCode" runat="server"></asp:TextBox></td>
            <td>Block</td><td><asp:TextBox ID="txtBlock" runat="server"></asp:TextBox></td></tr>
        <tr><td>City</td><td><asp:TextBox ID="txtCity" runat="server"></asp:TextBox></td>
            <td>State</td><td><asp:TextBox ID="txtState" runat="server"></asp:TextBox></td></tr>
        <tr><td>Country</td><td><asp:TextBox ID="txtCountry" runat="server"></asp:TextBox></td>
            <td>Location</td><td><asp:TextBox ID="txtLocation" runat="server"></asp:TextBox></td></tr>
        <tr><td colspan="4"><b>Preventive Maintenance</b></td></tr>
        <tr><td>1st PM</td><td><asp:TextBox ID="txtFirstPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFirstPM" Format="MM/dd/yyyy" /></td>
            <td>2nd PM</td><td><asp:TextBox ID="txtSecondPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtSecondPM" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>3rd PM</td><td><asp:TextBox ID="txtThirdPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtThirdPM" Format="MM/dd/yyyy" /></td>
            <td>4th PM</td><td><asp:TextBox ID="txtFourthPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtFourthPM" Format="MM/dd/yyyy" /></td></tr>
    </table>
    </td>
    <td id="tdUDF" runat="server" style="width: 25%"><asp:Panel ID="pnlUDF" runat="server"></asp:Panel></td>
    </tr></table>

    <h4>Service Calls</h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No service calls.">
        <Columns>
            <asp:BoundField DataField="callID" HeaderText="Call ID" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date" />
            <asp:BoundField DataField="subject" HeaderText="Subject" />
            <asp:BoundField DataField="callType" HeaderText="Call Type" />
            <asp:BoundField DataField="problemTyp" HeaderText="Problem Type" />
            <asp:BoundField DataField="technician" HeaderText="Technician" />
            <asp:BoundField DataField="status" HeaderText="Status" />
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddService" runat="server" Text="Add Service Call" />
    <asp:GridView ID="gvContract" runat="server" AutoGenerateColumns="true" CssClass="grid" Visible="false"></asp:GridView>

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
        <h5>Search Item</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Item Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvItemList" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
