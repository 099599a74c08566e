<%@ Page Title="Pick List Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PickListForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
        table.grid input[type=text] { width: 70px; }
    </style>
    <script type="text/javascript">
        function ShowSerialPop() { ShowPopup('divSerialPop'); }
        function HideSerialPop() { HidePopup('divSerialPop'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table id="tblFilter" runat="server" class="doc">
        <tr>
            <td class="lbl">Pick List No.</td>
            <td><asp:Label ID="lblID" runat="server"></asp:Label> <asp:Label ID="lblStatus" runat="server"></asp:Label></td>
            <td class="lbl">Pick Date</td>
            <td><asp:TextBox ID="txtPickDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtPickDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">User</td>
            <td><asp:DropDownList ID="cboUser" runat="server"></asp:DropDownList></td>
            <td class="lbl">Picker</td>
            <td><asp:DropDownList ID="cboPicker" runat="server"></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="lbl">Remarks</td>
            <td colspan="3"><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="2" Width="400px"></asp:TextBox></td>
        </tr>
    </table>

    <table id="tblResult" runat="server" style="width: 100%"><tr><td>
        <asp:HiddenField ID="hfScrollPosition" runat="server" />
        <asp:GridView ID="gvSO" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="No lines.">
            <Columns>
                <asp:BoundField DataField="customercode" HeaderText="Customer" />
                <asp:BoundField DataField="customerName" HeaderText="Name" />
                <asp:BoundField DataField="transNo" HeaderText="Document No." />
                <asp:BoundField DataField="soDate" HeaderText="Date" />
                <asp:BoundField DataField="lineID" HeaderText="Line" />
                <asp:BoundField DataField="itemcode" HeaderText="Item Code" />
                <asp:BoundField DataField="itemname" HeaderText="Description" />
                <asp:BoundField DataField="uomcode" HeaderText="UoM" />
                <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
                <asp:TemplateField HeaderText="Released">
                    <ItemTemplate>
                        <asp:Label ID="lblReleasedQty" runat="server" Text='<%# Eval("releasedQty") %>'></asp:Label>
                        <asp:Label ID="lblInvType" runat="server" Text='<%# Eval("invType") %>' style="display: none"></asp:Label>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Available">
                    <ItemTemplate>
                        <asp:Label ID="lblAvailableQty" runat="server" Text='<%# Eval("availableQty") %>'></asp:Label>
                        <asp:Label ID="lblItemsperunit" runat="server" Text='<%# Eval("itemsperUnit") %>' style="display: none"></asp:Label>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Picked">
                    <ItemTemplate>
                        <asp:TextBox ID="txtReleaseQty" runat="server" Text='<%# Eval("pickedQty") %>'></asp:TextBox>
                        <asp:Label ID="lblLID" runat="server" Text='<%# Eval("lid") %>' style="display: none"></asp:Label>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
                <asp:BoundField DataField="transType" HeaderText="Source" />
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:LinkButton ID="lnkSerial" runat="server" Text="Serial/Batch" OnClick="ViewSeialBatch"
                            CommandArgument='<%# Eval("itemcode") + ";" + Eval("itemname") + ";" + Eval("pickedQty") + ";" + Eval("manageItemBy") + ";" + Eval("lid") + ";" + Eval("stat") + ";" + Eval("itemsperUnit") + ";" + Eval("uomcode") + ";" + Eval("wrhse") %>'></asp:LinkButton>
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
    </td></tr></table>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnPickAll" runat="server" Text="Pick All" />
        <asp:Button ID="btnClearAll" runat="server" Text="Clear All" />
        <asp:Button ID="btnDone" runat="server" Text="Save" />
        <asp:Button ID="btnRelease" runat="server" Text="Release" OnClientClick="ShowLoader();" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
    </asp:Panel>

    <%-- serial / batch numbers of a line --%>
    <div id="divSerialPop" class="modal"><div class="modal-content">
        <h5>Serial / Batch Numbers</h5>
        <table class="doc">
            <tr><td class="lbl">Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:Label ID="lblUOMPop" runat="server"></asp:Label>
                Items per unit <asp:TextBox ID="txtItemsPerUnitPop" runat="server" ReadOnly="true"></asp:TextBox>
                Warehouse <asp:Label ID="lblWarehouseCodePop" runat="server"></asp:Label>
                <asp:TextBox ID="txtItemLineID" runat="server" style="display: none"></asp:TextBox></td></tr>
        </table>
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="#d32f2f"></asp:Label>
        <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                <asp:TemplateField HeaderText="Remaining">
                    <ItemTemplate><asp:Label ID="lblRemQty" runat="server" Text='<%# Eval("remqty") %>'></asp:Label></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Selected">
                    <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:ListBox ID="ListBox1" runat="server" style="display: none"></asp:ListBox>
        <p>Selected: <asp:Label ID="lblTotalSelected" runat="server"></asp:Label> <asp:Label ID="lblUoMSelected" runat="server"></asp:Label></p>
        <p><asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save Selection" />
            <input type="button" value="Close" onclick="HideSerialPop();" /></p>
    </div></div>
</asp:Content>
