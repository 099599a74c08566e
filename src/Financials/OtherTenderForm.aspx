<%@ Page Title="Other Tender Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.OtherTenderForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchGLAccounts() { ShowPopup('divSearchGLAccounts'); }
        function HideSearchGLAccounts() { HidePopup('divSearchGLAccounts'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%">
        <tr>
            <td id="tdMain" runat="server" style="width: 70%; vertical-align: top">
                <table>
                    <tr><td>Tender ID</td><td><asp:TextBox ID="txtTenderID" runat="server"></asp:TextBox></td></tr>
                    <tr><td>Tender Name</td><td><asp:TextBox ID="txtTenderName" runat="server"></asp:TextBox></td></tr>
                    <tr><td>GL Account</td><td><asp:TextBox ID="txtGLAccountCode" runat="server"></asp:TextBox>
                        <a href="#" class="noloader" onclick="ShowSearchGLAccounts(); return false;">Search</a>
                        <asp:TextBox ID="txtGlAccountName" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
                    <tr><td>Credit Card</td><td>
                        <asp:DropDownList ID="cboIsCreditCard" runat="server">
                            <asp:ListItem Value="0" Text="No"></asp:ListItem>
                            <asp:ListItem Value="1" Text="Yes"></asp:ListItem>
                        </asp:DropDownList></td></tr>
                </table>
            </td>
            <td id="tdUDF" runat="server" style="vertical-align: top">
                <asp:Panel ID="pnlUDF" runat="server"></asp:Panel>
            </td>
        </tr>
    </table>
    <p>
        <asp:Button ID="btnAdd" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>

    <div id="divSearchGLAccounts" class="modal">
        <div class="modal-content">
            <h5>Search GL Account</h5>
            <asp:TextBox ID="txtSearchGLAccounts" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchGLAccounts" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchGLAccounts();" />
            <asp:UpdatePanel ID="UpdatePanelGLAccounts" runat="server">
                <ContentTemplate>
                    <asp:GridView ID="gvGLAccountsList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                        <Columns>
                            <asp:BoundField DataField="code" HeaderText="Account No." />
                            <asp:BoundField DataField="AcctName" HeaderText="Account Name" />
                            <asp:CommandField ShowSelectButton="true" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearchGLAccounts" EventName="Click" />
                    <asp:PostBackTrigger ControlID="gvGLAccountsList" />
                </Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
