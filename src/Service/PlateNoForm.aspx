<%@ Page Title="Service Vehicle" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PlateNoForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .form td { padding: 2px 6px; vertical-align: top; }
        .form-group label, .form-group span { display: block; }
    </style>
    <script type="text/javascript">
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td id="tdMain" runat="server" style="width: 75%">
    <table class="form">
        <tr><td>ID</td><td><asp:TextBox ID="txtPID" runat="server" Enabled="false"></asp:TextBox></td></tr>
        <tr><td>Plate Type</td><td><asp:DropDownList ID="cboPlateType" runat="server">
                <asp:ListItem Value="Private" Text="Private"></asp:ListItem>
                <asp:ListItem Value="Public" Text="Public"></asp:ListItem>
                <asp:ListItem Value="Government" Text="Government"></asp:ListItem>
            </asp:DropDownList></td></tr>
        <tr><td>Plate No.</td><td><asp:TextBox ID="txtPlateNo" runat="server"></asp:TextBox></td></tr>
        <tr><td>Driver</td><td><asp:DropDownList ID="cboDriver" runat="server"></asp:DropDownList></td></tr>
    </table>

    </td>
    <td id="tdUDF" runat="server" style="width: 25%"><asp:Panel ID="pnlUDF" runat="server"></asp:Panel></td>
    </tr></table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back" />
    </p>
    <div id="divSearchCall" class="modal" style="display: none"><div class="modal-content">
        <h5>Search</h5>
        <asp:UpdatePanel ID="UpdatePanelCall" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCall" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCall" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HidePopup('divSearchCall');" />
            <asp:GridView ID="gvCallList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>

                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Select" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
