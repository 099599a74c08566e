<%@ Page Title="Receipt from Production" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReceiptFGForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #999; background: #fff; }
        table.grid input[type=text] { width: 80px; }
    </style>
    <script type="text/javascript">
        function ShowSearchProduct() { ShowPopup('divSearchProduct'); }
        function HideSearchProduct() { HidePopup('divSearchProduct'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function HideEditPop() { HidePopup('divEditPop'); }
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td>Production Order</td>
            <td><asp:TextBox ID="txtProductionOrder" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearch" runat="server" href="#" class="noloader" onclick="ShowSearchProduct(); return false;">Search</a>
</td>
            <td>Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox> <asp:Label ID="lblStatus" runat="server"></asp:Label></td>
        </tr>
        <tr>
            <td>Product</td>
            <td><asp:TextBox ID="txtProductCode" runat="server" ReadOnly="true" Width="100px"></asp:TextBox>
                <asp:TextBox ID="txtProduct" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Production Type</td>
            <td><asp:DropDownList ID="cboProductionType" runat="server" Enabled="false">
                    <asp:ListItem Value="Standard" Text="Standard"></asp:ListItem>
                    <asp:ListItem Value="Special" Text="Special"></asp:ListItem>
                    <asp:ListItem Value="Disassembly" Text="Disassembly"></asp:ListItem>
                    <asp:ListItem Value="Rework" Text="Rework"></asp:ListItem>
                    <asp:ListItem Value="By-Product" Text="By-Product"></asp:ListItem>
                </asp:DropDownList></td>
            <td></td><td></td>
        </tr>
    </table>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <div style="overflow-x: auto">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound" OnRowCommand="ActionCommand">
        <Columns>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lblLineID" runat="server" Text='<%# Eval("lID") %>' style="display: none"></asp:Label></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="transType" HeaderText="Type" />
            <asp:TemplateField HeaderText="Receipt Type">
                <ItemTemplate>
                    <asp:Label ID="lblTransTypeRow" runat="server" Text='<%# Eval("transType") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboTransTypeRow" runat="server">
                        <asp:ListItem Value="Completed" Text="Completed"></asp:ListItem>
                        <asp:ListItem Value="Rejected" Text="Rejected"></asp:ListItem>
                        <asp:ListItem Value="Reworked" Text="Reworked"></asp:ListItem>
                        <asp:ListItem Value="By-Product" Text="By-Product"></asp:ListItem>
                    </asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Warehouse">
                <ItemTemplate>
                    <asp:Label ID="lblWrhse" runat="server" Text='<%# Eval("wrhse") %>' Visible="false"></asp:Label>
                    <asp:DropDownList ID="cboGvWarehouse" runat="server"></asp:DropDownList>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:TemplateField HeaderText="Unit Price">
                <ItemTemplate>
                    <asp:Label ID="lblUnitPrice" runat="server" Text='<%# Eval("uprice") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtUnitPrice" runat="server" Text='<%# Eval("uprice") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:ButtonField CommandName="Remove" Text="Remove" />
            <asp:ButtonField CommandName="Select" Text="Serial/Batch" />
            <asp:ButtonField CommandName="View" Text="Edit Qty" />
            <asp:BoundField DataField="totalprice" HeaderText="Total" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField HeaderText="Dimension 1"><ItemTemplate><asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2"><ItemTemplate><asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3"><ItemTemplate><asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4"><ItemTemplate><asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5"><ItemTemplate><asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    </div>

    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Post" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="window.print(); return false;" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
        <asp:LinkButton ID="lnkBtnDelete" runat="server" OnClick="lnkBtnDelete_Click" style="display: none"></asp:LinkButton>
    </p>

    <div id="divSearchProduct" class="modal"><div class="modal-content">
        <h5>Released Production Orders</h5>
        <asp:UpdatePanel ID="UpdatePanelProduct" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchProduct" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchProduct" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchProduct();" />
            <asp:GridView ID="gvProductList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Production Order" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="productNo" HeaderText="Product No." />
                    <asp:BoundField DataField="product" HeaderText="Product" />
                    <asp:BoundField DataField="productionType" HeaderText="Type" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvProductList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- serial / batch numbers of a received line: typed one by one or created from a prefix and a number --%>
    <div id="divSerial" class="modal"><div class="modal-content">
        <h5>Serial / Batch Numbers</h5>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
        <table class="doc">
            <tr><td>Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtlID" runat="server" style="display: none"></asp:TextBox>
                <asp:TextBox ID="txtOperation" runat="server" style="display: none"></asp:TextBox></td></tr>
            <tr><td>Auto Create</td><td>Prefix <asp:TextBox ID="txtString" runat="server" Width="100px"></asp:TextBox>
                Starting No. <asp:TextBox ID="txtNumber" runat="server" Width="100px"></asp:TextBox>
                <asp:Button ID="btnAutoCreate" runat="server" Text="Auto Create" /></td></tr>
            <tr><td>Serial/Batch No.</td><td><asp:TextBox ID="txtSerialNoPop" runat="server"></asp:TextBox>
                Qty <asp:TextBox ID="txtQtyPop" runat="server" Width="60px"></asp:TextBox>
                Expiration <asp:TextBox ID="txtExpirationDate" runat="server" Width="100px"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender4" runat="server" TargetControlID="txtExpirationDate" Format="MM/dd/yyyy" />
                <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Add" /></td></tr>
        </table>
        <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="Red"></asp:Label>
        <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" Enabled="false" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                <asp:BoundField DataField="qty" HeaderText="Qty" />
                <asp:TemplateField Visible="false"><ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        Total: <asp:Label ID="lblTotalSelected" runat="server"></asp:Label>
        <p>
            <asp:Button ID="btnSerialPopClose" runat="server" Text="Apply" />
            <asp:Button ID="btnSerialPopCancel" runat="server" Text="Cancel" />
            <input type="button" value="Close" onclick="HideSerialPop();" />
        </p>
        </ContentTemplate><Triggers>
            <asp:PostBackTrigger ControlID="btnSerialPopClose" /><asp:PostBackTrigger ControlID="btnSerialPopCancel" />
        </Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divEditPop" class="modal"><div class="modal-content">
        <h5>Received Quantity</h5>
        <table class="doc">
            <tr><td>Item Code</td><td><asp:TextBox ID="txtEditItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Description</td><td><asp:TextBox ID="txtEditItemDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Quantity</td><td><asp:TextBox ID="txtEditIssued" runat="server"></asp:TextBox></td></tr>
            <tr><td>Receipt Type</td><td><asp:DropDownList ID="cboTransType" runat="server">
                        <asp:ListItem Value="Completed" Text="Completed"></asp:ListItem>
                        <asp:ListItem Value="Rejected" Text="Rejected"></asp:ListItem>
                        <asp:ListItem Value="Reworked" Text="Reworked"></asp:ListItem>
                        <asp:ListItem Value="By-Product" Text="By-Product"></asp:ListItem>
                    </asp:DropDownList></td></tr>
        </table>
        <asp:Button ID="btnSaveEdit" runat="server" Text="Save" />
        <input type="button" value="Close" onclick="HideEditPop();" />
    </div></div>

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Item</h5>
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
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
