<%@ Page Title="Production Order Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ProductionOrderForm" %>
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
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowEditPop() { ShowPopup('divEditPop'); }
        function HideEditPop() { HidePopup('divEditPop'); }
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function ShowDimension() { ShowPopup('divDimensionPop'); }
        function HideDimension() { HidePopup('divDimensionPop'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function RowOf(e) { return e.closest('tr').rowIndex - 1; }
        function OpenDimension(e, dimCode) {
            ctl('txtRow').value = e ? RowOf(e) : ''; ctl('txtDimCode').value = dimCode; ShowSearchDimension(); return false;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td>Type</td>
            <td><asp:DropDownList ID="cboProductionType" runat="server">
                    <asp:ListItem Value="Standard" Text="Standard"></asp:ListItem>
                    <asp:ListItem Value="Special" Text="Special"></asp:ListItem>
                    <asp:ListItem Value="Disassembly" Text="Disassembly"></asp:ListItem>
                </asp:DropDownList></td>
            <td>Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Status</td>
            <td><asp:DropDownList ID="cboStatus" runat="server">
                    <asp:ListItem Value="Planned" Text="Planned"></asp:ListItem>
                    <asp:ListItem Value="Released" Text="Released"></asp:ListItem>
                    <asp:ListItem Value="Closed" Text="Closed"></asp:ListItem>
                    <asp:ListItem Value="Cancelled" Text="Cancelled"></asp:ListItem>
                </asp:DropDownList></td>
            <td>Order Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Product No.</td>
            <td><asp:TextBox ID="txtProductNo" runat="server" AutoPostBack="true"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchProduct(); return false;">Search</a>
                <asp:Label ID="lblProductName" runat="server"></asp:Label></td>
            <td>Start Date</td>
            <td><asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtStartDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Bill of Materials</td>
            <td><asp:DropDownList ID="cboBoMName" runat="server" AutoPostBack="true"></asp:DropDownList></td>
            <td>Due Date</td>
            <td><asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="txtEndDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Planned Qty</td>
            <td><asp:TextBox ID="txtPlannedQty" runat="server"></asp:TextBox>
                <asp:Button ID="btnApply" runat="server" Text="Apply to Materials" />
                UoM <asp:TextBox ID="txtUoMName" runat="server" Width="60px"></asp:TextBox></td>
            <td>Completed Qty</td>
            <td><asp:TextBox ID="txtCompletedQty" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Warehouse</td>
            <td><asp:TextBox ID="txtWareHouse" runat="server" Width="100px"></asp:TextBox>
                <asp:TextBox ID="txtWareHouseName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Rejected Qty</td>
            <td><asp:TextBox ID="txtRejectedQty" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Sales Order</td>
            <td><asp:TextBox ID="txtSalesOrder" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearchSO" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a></td>
            <td>Reworked Qty</td>
            <td><asp:TextBox ID="txtReworkedQty" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Customer</td>
            <td><asp:TextBox ID="txtSOCustomerCode" runat="server" ReadOnly="true" Width="100px"></asp:TextBox>
                <asp:TextBox ID="txtSOCustomerName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>By-Product Qty</td>
            <td><asp:TextBox ID="txtByProductQty" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>By-Product</td>
            <td><asp:TextBox ID="txtByProductNo" runat="server" ReadOnly="true" Width="100px"></asp:TextBox>
                <asp:TextBox ID="txtByProductName" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Yield</td>
            <td><asp:TextBox ID="txtPercentYield" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Distribution Rule</td>
            <td><asp:TextBox ID="txtDistrRule" runat="server"></asp:TextBox>
                <a href="#" class="noloader" onclick="ShowDimension(); return false;">...</a></td>
            <td>Project</td>
            <td><asp:TextBox ID="txtProject" runat="server"></asp:TextBox></td>
        </tr>
        <tr>
            <td>Plant</td>
            <td><asp:DropDownList ID="cboPlant" runat="server"></asp:DropDownList></td>
            <td></td><td></td>
        </tr>
    </table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>

    <p><asp:LinkButton ID="AddItemLink" runat="server" Text="Add Item" OnClientClick="ShowSearchItem(); return false;"></asp:LinkButton></p>
    <div style="overflow-x: auto">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lblPolID" runat="server" Text='<%# Eval("polID") %>' style="display: none"></asp:Label></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itmnme" HeaderText="Description" />
            <asp:BoundField DataField="BasedQty" HeaderText="Base Qty" />
            <asp:BoundField DataField="plannedQty" HeaderText="Planned Qty" />
            <asp:BoundField DataField="issued" HeaderText="Issued" />
            <asp:BoundField DataField="available" HeaderText="Available" />
            <asp:TemplateField>
                <ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("itemcd") %>'></asp:LinkButton></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="UoM" HeaderText="UoM" />
            <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate><asp:TextBox ID="txtOcrCode" runat="server" Text='<%# Eval("ocrCode") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 1);">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate><asp:TextBox ID="txtOcrCode2" runat="server" Text='<%# Eval("ocrCode2") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 2);">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate><asp:TextBox ID="txtOcrCode3" runat="server" Text='<%# Eval("ocrCode3") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 3);">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate><asp:TextBox ID="txtOcrCode4" runat="server" Text='<%# Eval("ocrCode4") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 4);">...</a></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate><asp:TextBox ID="txtOcrCode5" runat="server" Text='<%# Eval("ocrCode5") %>'></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 5);">...</a></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    </div>

    <table class="doc"><tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="300px"></asp:TextBox></td></tr></table>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnPost" runat="server" Text="Add" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Update" Visible="false" />
        <asp:Button ID="btnClose" runat="server" Text="Close Order" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </p>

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

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Item</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvItemList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divEditPop" class="modal"><div class="modal-content">
        <h5>Item</h5>
        <table class="doc">
            <tr><td>Item Code</td><td><asp:TextBox ID="txtItemCode" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Description</td><td><asp:TextBox ID="txtDescription" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>UoM</td><td><asp:TextBox ID="txtUoM" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Available</td><td><asp:TextBox ID="txtAvailableQty" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td>Quantity</td><td><asp:TextBox ID="txtQty" runat="server"></asp:TextBox></td></tr>
        </table>
        <asp:Button ID="btnSaveEdit" runat="server" Text="Add" />
        <input type="button" value="Close" onclick="HideEditPop();" />
    </div></div>

    <div id="divSearchCustomer" class="modal"><div class="modal-content">
        <h5>Search Sales Order</h5>
        <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="transNo" HeaderText="Sales Order" />
                    <asp:BoundField DataField="transdate" HeaderText="Date" />
                    <asp:BoundField DataField="code" HeaderText="Customer" />
                    <asp:BoundField DataField="customerName" HeaderText="Name" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers></asp:UpdatePanel>
    </div></div>

    <div id="divDimensionPop" class="modal"><div class="modal-content">
        <h5>Distribution Rule</h5>
        <div id="divBodyDimension" runat="server">
            <div id="divDimension" runat="server" style="display: inline"><asp:Label ID="lblPopOcrCode" runat="server" Text="Dimension 1"></asp:Label>
                <asp:TextBox ID="txtPopOcrCode" runat="server"></asp:TextBox> <a href="#" class="noloader" onclick="HideDimension(); return OpenDimension(null, 1);">...</a><br /></div>
            <div id="divDimension2" runat="server" style="display: inline"><asp:Label ID="lblPopOcrCode2" runat="server" Text="Dimension 2"></asp:Label>
                <asp:TextBox ID="txtPopOcrCode2" runat="server"></asp:TextBox> <a href="#" class="noloader" onclick="HideDimension(); return OpenDimension(null, 2);">...</a><br /></div>
            <div id="divDimension3" runat="server" style="display: inline"><asp:Label ID="lblPopOcrCode3" runat="server" Text="Dimension 3"></asp:Label>
                <asp:TextBox ID="txtPopOcrCode3" runat="server"></asp:TextBox> <a href="#" class="noloader" onclick="HideDimension(); return OpenDimension(null, 3);">...</a><br /></div>
            <div id="divDimension4" runat="server" style="display: inline"><asp:Label ID="lblPopOcrCode4" runat="server" Text="Dimension 4"></asp:Label>
                <asp:TextBox ID="txtPopOcrCode4" runat="server"></asp:TextBox> <a href="#" class="noloader" onclick="HideDimension(); return OpenDimension(null, 4);">...</a><br /></div>
            <div id="divDimension5" runat="server" style="display: inline"><asp:Label ID="lblPopOcrCode5" runat="server" Text="Dimension 5"></asp:Label>
                <asp:TextBox ID="txtPopOcrCode5" runat="server"></asp:TextBox> <a href="#" class="noloader" onclick="HideDimension(); return OpenDimension(null, 5);">...</a><br /></div>
        </div>
        <asp:Button ID="btnApplyDimension" runat="server" Text="Apply" />
        <input type="button" value="Close" onclick="HideDimension();" />
    </div></div>

    <div id="divSearchDimension" class="modal"><div class="modal-content">
        <h5>Search Dimension</h5>
        <asp:UpdatePanel ID="UpdatePanelDimension" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchDimension" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchDimension" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchDimension();" />
            <asp:GridView ID="gvDimensionList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:BoundField DataField="prcCode" HeaderText="Code" />
                    <asp:BoundField DataField="prcName" HeaderText="Name" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:Label ID="lblGvDimcoded" runat="server" Text='<%# Eval("dimcode") %>' style="display: none"></asp:Label>
                            <asp:Label ID="lblGvRow" runat="server" Text='<%# Eval("iRow") %>' style="display: none"></asp:Label>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="gvDimensionList" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
