<%@ Page Title="Suggested Order" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ICO" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
        function showmodalweekbuffer() { ShowPopup('divWeekBuffer'); }
        function Hidemodalweekbuffer() { HidePopup('divWeekBuffer'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table>
        <tr><td>Based On</td><td><asp:DropDownList ID="selectType" runat="server">
                <asp:ListItem Value="" Text=""></asp:ListItem>
                <asp:ListItem Value="A/R Invioce" Text="A/R Invoice"></asp:ListItem>
                <asp:ListItem Value="Sales Order" Text="Sales Order"></asp:ListItem>
            </asp:DropDownList></td>
            <td>Document No.</td><td><asp:TextBox ID="txtPoTransNo" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Vendor</td><td><asp:TextBox ID="txtCustomerCode" runat="server" ReadOnly="true"></asp:TextBox>
                <a id="lnkSearchCustomer" runat="server" href="#" class="noloader" onclick="ShowSearchCustomer(); return false;">Search</a>
                <asp:TextBox ID="hiddenCustomerCode" runat="server" style="display: none"></asp:TextBox></td>
            <td>Date</td><td><asp:TextBox ID="txttransdate" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
        <tr><td>Manufacturer</td><td><asp:DropDownList ID="cboManufacturer" runat="server"></asp:DropDownList></td>
            <td>Warehouse</td><td><asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList></td></tr>
        <tr><td>Weeks Buffer</td><td><asp:TextBox ID="txtweekbuffer" runat="server" ReadOnly="true" Width="60"></asp:TextBox></td></tr>
    </table>
    <div style="display: none">
        <asp:TextBox ID="Editmode" runat="server"></asp:TextBox>
        <asp:TextBox ID="doctype" runat="server"></asp:TextBox>
        <asp:TextBox ID="remarks" runat="server"></asp:TextBox>
        <asp:TextBox ID="totalBeforeDiscount" runat="server"></asp:TextBox>
        <asp:TextBox ID="totalPaymentDue" runat="server"></asp:TextBox>
        <asp:TextBox ID="paymentTerms" runat="server"></asp:TextBox>
        <asp:TextBox ID="currencyCode" runat="server"></asp:TextBox>
        <asp:TextBox ID="discount" runat="server"></asp:TextBox>
        <asp:TextBox ID="freight" runat="server"></asp:TextBox>
        <asp:TextBox ID="tax" runat="server"></asp:TextBox>
    </div>
    <p>
        <asp:Button ID="btnOk" runat="server" Text="Compute" OnClick="btnOk_Click" />
        <asp:Button ID="btnClear" runat="server" Text="Clear" OnClick="btnClear_Click" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowSorting="true"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No items.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:CheckBox ID="chkRow" runat="server" />
                    <asp:Label ID="lblTransNo" runat="server" Text='<%# Eval("transNo") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblserno" runat="server" Text='<%# Eval("serno") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblitemnm" runat="server" Text='<%# Eval("itemnm") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblunitPrice" runat="server" Text='<%# Eval("unitPrice") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblwrhse" runat="server" Text='<%# Eval("wrhse") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblUoMCode" runat="server" Text='<%# Eval("UoMCode") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblbasedfrom" runat="server" Text='<%# Eval("basedfrom") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblbasedTransNo" runat="server" Text='<%# Eval("basedTransNo") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblcurrencyCode" runat="server" Text='<%# Eval("currencyCode") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblexchangeRate" runat="server" Text='<%# Eval("exchangeRate") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbldiscount" runat="server" Text='<%# Eval("discount") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblinventoryUoM" runat="server" Text='<%# Eval("inventoryUoM") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbltaxCode" runat="server" Text='<%# Eval("taxCode") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbltaxAmount" runat="server" Text='<%# Eval("taxAmount") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbllineTotalLocal" runat="server" Text='<%# Eval("lineTotalLocal") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbllineCurrency" runat="server" Text='<%# Eval("lineCurrency") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbllineTotalForeign" runat="server" Text='<%# Eval("lineTotalForeign") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblOcrCode" runat="server" Text='<%# Eval("OcrCode") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblOcrCode2" runat="server" Text='<%# Eval("OcrCode2") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblOcrCode3" runat="server" Text='<%# Eval("OcrCode3") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblOcrCode4" runat="server" Text='<%# Eval("OcrCode4") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblOcrCode5" runat="server" Text='<%# Eval("OcrCode5") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblbomID" runat="server" Text='<%# Eval("bomID") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lbllineNum" runat="server" Text='<%# Eval("lineNum") %>' style="display: none"></asp:Label>
                    <asp:Label ID="lblitemsPerUnit" runat="server" Text='<%# Eval("itemsPerUnit") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itmCode" HeaderText="Item Code" SortExpression="itmCode" />
            <asp:BoundField DataField="pack" HeaderText="Pack" />
            <asp:TemplateField HeaderText="Weeks Buffer">
                <ItemTemplate><asp:TextBox ID="txtBuffer" runat="server" Text='<%# Eval("buffer") %>' Width="50"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="onhand" HeaderText="On Hand" />
            <asp:BoundField DataField="onOrder" HeaderText="On Order" />
            <asp:BoundField DataField="isComitted" HeaderText="Committed" />
            <asp:BoundField DataField="invntItem" HeaderText="Available" />
            <asp:BoundField DataField="AveSales" HeaderText="Ave. Weekly Sales" />
            <asp:TemplateField HeaderText="Suggested Order (pcs)">
                <ItemTemplate><asp:TextBox ID="txtsuggsOrdpcs" runat="server" Text='<%# Eval("suggsOrdpcs") %>' Width="60"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="suggsOrdcse" HeaderText="Order UoM" />
            <asp:BoundField DataField="weeksSply" HeaderText="Weeks Supply" />
            <asp:BoundField DataField="OvrStock" HeaderText="Over Stock" />
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnRemoveRow" runat="server" Text="Remove Unticked Rows" OnClick="btnRemoveRow_Click" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <p>
        <asp:Panel ID="ActionPanel" runat="server" style="display: inline"></asp:Panel>
        <asp:Button ID="btnsave" runat="server" Text="Save" Enabled="false" />
        <asp:Button ID="btnPost" runat="server" Text="Post" />
        <asp:Button ID="btnForApproval" runat="server" Text="Send for Approval" Enabled="false" />
        <asp:Button ID="btnCopyFrom" runat="server" Text="Copy From" Visible="false" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false" />
        <asp:Button ID="btnClose" runat="server" Text="Close" Visible="false" />
    </p>

    <%-- vendor search (ShowSearchCustomer) --%>
    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Vendor</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20"
                OnPageIndexChanging="gvCustomerList_PageIndexChanging">
                <Columns>
                    <asp:BoundField DataField="code" HeaderText="Code" />
                    <asp:BoundField DataField="vendorName" HeaderText="Name" />
                    <asp:BoundField DataField="firmname" HeaderText="Manufacturer" />
                    <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                    <asp:BoundField DataField="groupCode" HeaderText="Group" />
                    <asp:BoundField DataField="PaymentTerms" HeaderText="Payment Terms" />
                    <asp:CommandField ShowSelectButton="true" />
                </Columns>
            </asp:GridView>
        </div>
    </div>

    <%-- weeks of buffer (showmodalweekbuffer) --%>
    <div id="divWeekBuffer" class="modal">
        <div class="modal-content">
            <h5>Weeks of Buffer</h5>
            <asp:TextBox ID="txtmodalweeksBuffer" runat="server"></asp:TextBox>
            <asp:Button ID="btnweeksbuffer" runat="server" Text="OK" />
            <input type="button" value="Close" onclick="Hidemodalweekbuffer();" />
        </div>
    </div>
</asp:Content>
