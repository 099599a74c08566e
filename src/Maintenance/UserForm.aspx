<%@ Page Title="User Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.UserForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchShrm() { ShowPopup('divSearchShrm'); }
        function HideSearchShrm() { HidePopup('divSearchShrm'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>User Code</td><td><asp:TextBox ID="txtCode" runat="server" MaxLength="20"></asp:TextBox></td></tr>
        <tr><td>User Name</td><td><asp:TextBox ID="txtName" runat="server"></asp:TextBox></td></tr>
        <tr><td>Password</td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password"></asp:TextBox></td></tr>
        <tr><td>Branch</td><td><asp:DropDownList ID="cboBranch" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Department</td><td><asp:DropDownList ID="cboDepartment" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Role</td><td><asp:DropDownList ID="cboRole" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Default Warehouse</td><td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Cost Center</td><td><asp:TextBox ID="txtShrm" runat="server"></asp:TextBox>
            <asp:LinkButton ID="lnkSearchShrm" runat="server" OnClick="lnkSearchShrm_Click">Search</asp:LinkButton></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkAdmin" runat="server" Text="Administrator" />
            <asp:CheckBox ID="chkInactive" runat="server" Text="Inactive" /></td></tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
    </p>

    <%-- cost center search pop-up --%>
    <div id="divSearchShrm" class="modal">
        <div class="modal-content">
            <h5>Search Cost Center</h5>
            <asp:UpdatePanel ID="UpdatePanelShrm" runat="server">
                <ContentTemplate>
                    <asp:TextBox ID="txtSearchShrm" runat="server"></asp:TextBox>
                    <asp:Button ID="btnSearchShrm" runat="server" Text="Search" />
                    <input type="button" value="Close" onclick="HideSearchShrm();" />
                    <asp:GridView ID="gvShrmList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No cost centers found.">
                        <Columns>
                            <asp:BoundField DataField="prcCode" HeaderText="Code" />
                            <asp:BoundField DataField="prcName" HeaderText="Name" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:PostBackTrigger ControlID="gvShrmList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
