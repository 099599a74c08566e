<%@ Page Title="PM Set" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PMSetForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
    <script type="text/javascript">
        function ShowSearchTech() { ShowPopup('divSearchTech'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%">
    <table class="form">
        <tr><td>Set ID</td><td><asp:TextBox ID="txtCode" runat="server" Enabled="false"></asp:TextBox></td></tr>
        <tr><td>Set Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>1st PM</td><td><asp:TextBox ID="txtFirstPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFirstPM" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>2nd PM</td><td><asp:TextBox ID="txtSecondPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtSecondPM" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>3rd PM</td><td><asp:TextBox ID="txtThirdPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtThirdPM" Format="MM/dd/yyyy" /></td></tr>
        <tr><td>4th PM</td><td><asp:TextBox ID="txtFourthPM" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtFourthPM" Format="MM/dd/yyyy" /></td></tr>
    </table>
    <h4>Equipment Cards</h4>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No equipment cards.">
        <Columns>
            <asp:BoundField DataField="customerCode" HeaderText="Customer" />
            <asp:BoundField DataField="customerName" HeaderText="Name" />
            <asp:BoundField DataField="serialNo" HeaderText="Serial No." />
            <asp:TemplateField><ItemTemplate>
                <asp:LinkButton ID="lnkRemove" runat="server" Text="Remove" CommandArgument='<%# Eval("insID") + ";" + Eval("customerCode") + ";" + Eval("serialNo") %>' OnClick="DeleteRecord"></asp:LinkButton>
            </ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnAddEquipmentCard" runat="server" Text="Add Equipment Card" OnClientClick="ShowSearchTech(); return false;" />
    </td>
    <td id="tdUDF" runat="server" style="width: 25%"><asp:Panel ID="pnlUDF" runat="server"></asp:Panel></td>
    </tr></table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back" />
    </p>
    <div id="divSearchTech" class="modal"><div class="modal-content">
        <h5>Search Equipment Card</h5>
        <asp:UpdatePanel ID="UpdatePanelTech" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchTech" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchTech" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HidePopup('divSearchTech');" />
            <asp:GridView ID="gvTechList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="insID" HeaderText="ID" />
                    <asp:BoundField DataField="customerCode" HeaderText="Customer" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:BoundField DataField="serialNo" HeaderText="Serial No." />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Select" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
