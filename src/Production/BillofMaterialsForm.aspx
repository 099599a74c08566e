<%@ Page Title="Bill of Materials" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.BillOfMaterialsForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .popup { background: #fff; border: 1px solid #999; padding: 12px; }
        table.grid input[type=text] { width: 80px; }
    </style>
    <script type="text/javascript">
        function ShowSearchProduct() { ShowPopup('divSearchProduct'); }
        function HideSearchProduct() { HidePopup('divSearchProduct'); HidePopup('divSearchByProduct'); }
        function ShowSearchByProduct() { ShowPopup('divSearchByProduct'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td>Product No.</td>
            <td><asp:TextBox ID="txtProductNo" runat="server" AutoPostBack="true"></asp:TextBox>
                <a href="#" class="noloader" onclick="ShowSearchProduct(); return false;">Search</a>
                <asp:Label ID="lblProductName" runat="server"></asp:Label></td>
            <td>BOM Type</td>
            <td><asp:DropDownList ID="cboBoMType" runat="server">
                    <asp:ListItem Value="Production" Text="Production"></asp:ListItem>
                    <asp:ListItem Value="Assembly" Text="Assembly"></asp:ListItem>
                    <asp:ListItem Value="Sales" Text="Sales"></asp:ListItem>
                    <asp:ListItem Value="Template" Text="Template"></asp:ListItem>
                </asp:DropDownList></td>
        </tr>
        <tr>
            <td>BOM Name</td>
            <td><asp:DropDownList ID="cboBoMName" runat="server" AutoPostBack="true"></asp:DropDownList>
                <asp:TextBox ID="txtBoMName" runat="server"></asp:TextBox>
                <asp:Button ID="btnAddNew" runat="server" Text="New BOM" Visible="false" /></td>
            <td>Warehouse</td>
            <td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td>Quantity</td>
            <td><asp:TextBox ID="txtXQty" runat="server"></asp:TextBox></td>
            <td>Price List</td>
            <td><asp:DropDownList ID="cboPricelist" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td>Production Std. Cost</td>
            <td><asp:TextBox ID="txtProductionStdCost" runat="server"></asp:TextBox></td>
            <td>Planned Avg. Production Size</td>
            <td><asp:TextBox ID="txtPlannedAverageProductionSize" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Distribution Rule</td>
            <td><asp:TextBox ID="txtdistRule" runat="server"></asp:TextBox></td>
            <td>Yield</td>
            <td><asp:TextBox ID="txtPercentYield" runat="server" Width="80px"></asp:TextBox>
                <asp:DropDownList ID="cboYield" runat="server">
                    <asp:ListItem Value="Percentage" Text="Percentage"></asp:ListItem>
                    <asp:ListItem Value="Quantity" Text="Quantity"></asp:ListItem>
                </asp:DropDownList></td>
        </tr>
        <tr>
            <td>By-Product</td>
            <td><asp:TextBox ID="txtByProductNo" runat="server"></asp:TextBox>
                <asp:Button ID="btnSearchByProduct" runat="server" Text="Search" /></td>
            <td></td><td></td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Raw Material" OnClientClick="ShowSearchItem(); return false;" />
        Barcode <asp:TextBox ID="txtItemSerialNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add" OnClientClick="return false;" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lblLineID" runat="server" Text='<%# Eval("rawID") %>' style="display: none"></asp:Label></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="itemcode" HeaderText="Item Code" />
            <asp:BoundField DataField="itmnme" HeaderText="Description" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="UoM" HeaderText="UoM" />
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("unitprice") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("unitprice") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("warehouseCode") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField>
                <ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" Text="Remove" OnClick="DeleteRecord" CommandArgument='<%# Eval("itemcode") %>'></asp:LinkButton></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Issue Method">
                <ItemTemplate>
                    <asp:Label ID="lblIssueMethod" runat="server" Text='<%# Eval("issueMethod") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboIssueMethod" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <p>
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnPost" runat="server" Text="Save" Visible="false" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false" />
        <asp:Button ID="btnRemoved" runat="server" Text="Remove BOM" Visible="false" />
        <ajaxToolkit:ConfirmButtonExtender ID="cbeii" runat="server" TargetControlID="btnRemoved" ConfirmText="Remove this bill of materials?" />
        <ajaxToolkit:ModalPopupExtender ID="mpeii" runat="server" TargetControlID="btnYesii" PopupControlID="pnlPopupii" CancelControlID="btnNoii" BackgroundCssClass="modal" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </p>
    <asp:Panel ID="pnlPopupii" runat="server" CssClass="popup" style="display: none">
        <asp:Button ID="btnYesii" runat="server" Text="Yes" /> <asp:Button ID="btnNoii" runat="server" Text="No" />
    </asp:Panel>

    <div id="divSearchProduct" class="modal"><div class="modal-content">
        <h5>Search Product</h5>
        <asp:UpdatePanel ID="UpdatePanelProduct" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchProduct" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchProduct" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchProduct();" />
            <asp:GridView ID="gvProductList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvProductList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divSearchByProduct" class="modal"><div class="modal-content">
        <h5>Search By-Product</h5>
        <asp:UpdatePanel ID="UpdatePanelByProduct" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchByProduct" runat="server"></asp:TextBox>
            <input type="button" value="Close" onclick="HideSearchProduct();" />
            <asp:GridView ID="gvByProductList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvByProductList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Raw Material</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" OnClientClick="ShowLoader();" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
