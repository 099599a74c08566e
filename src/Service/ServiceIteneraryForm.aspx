<%@ Page Title="Service Itinerary" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ServiceIteneraryForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
    <script type="text/javascript">
        function ShowSearchCall() { ShowPopup('divSearchCall'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%">
    <table class="form">
        <tr><td>Job Order No.</td><td><asp:TextBox ID="txtID" runat="server"></asp:TextBox></td>
            <td>Reference No.</td><td><asp:TextBox ID="txtJobOrderNo" runat="server" AutoPostBack="true"></asp:TextBox></td></tr>
        <tr><td>Team</td><td><asp:DropDownList ID="cboTeam" runat="server"></asp:DropDownList></td>
            <td>Added By</td><td><asp:TextBox ID="txtAddedBy" runat="server" Enabled="false"></asp:TextBox></td></tr>
        <tr><td>Driver</td><td><asp:DropDownList ID="cboDriver" runat="server" AutoPostBack="true"></asp:DropDownList></td>
            <td>Date Created</td><td><asp:TextBox ID="txtDateCreated" runat="server" Enabled="false"></asp:TextBox></td></tr>
        <tr><td>Plate No.</td><td><asp:DropDownList ID="cboPlateNo" runat="server"></asp:DropDownList></td><td></td><td></td></tr>
    </table>
    <h4>Service Calls</h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No service calls.">
        <Columns>
            <asp:BoundField DataField="callID" HeaderText="Call ID" />
            <asp:BoundField DataField="customerCode" HeaderText="Customer" />
            <asp:BoundField DataField="customerName" HeaderText="Name" />
            <asp:BoundField DataField="subject" HeaderText="Subject" />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemove" runat="server" Text="Remove" CommandArgument='<%# Eval("callID") %>' OnClick="DeleteRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddCall" runat="server" Text="Add Service Call" OnClientClick="ShowSearchCall(); return false;" />
    </td>
    <td id="tdUDF" runat="server" style="width: 25%"><asp:Panel ID="pnlUDF" runat="server"></asp:Panel></td>
    </tr></table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back" />
    </p>
    <div id="divSearchCall" class="modal"><div class="modal-content">
        <h5>Search Service Call</h5>
        <asp:UpdatePanel ID="UpdatePanelCall" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCall" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCall" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HidePopup('divSearchCall');" />
            <asp:GridView ID="gvCallList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="callID" HeaderText="Call ID" />
                    <asp:BoundField DataField="customerName" HeaderText="Customer" />
                    <asp:BoundField DataField="subject" HeaderText="Subject" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Select" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
