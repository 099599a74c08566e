<%@ Page Title="Transfer Out Details" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.TransferOutForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .doc .lbl { color: #555; white-space: nowrap; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #999; background: #fff; }
        table.grid input[type=text] { width: 80px; }
    </style>
    <script type="text/javascript">
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowSerialPop() { ShowPopup('divSerial'); }
        function HideSerialPop() { HidePopup('divSerial'); }
        function ShowSearchDimension() { ShowPopup('divSearchDimension'); }
        function HideSearchDimension() { HidePopup('divSearchDimension'); }
        function ShowForApproval() { ShowPopup('divForApproval'); }
        function HideForApproval() { HidePopup('divForApproval'); }
        function RowOf(e) { return e.closest('tr').rowIndex - 1; }
        function OpenDimension(e, dimCode) {
            ctl('txtRow').value = RowOf(e); ctl('txtDimCode').value = dimCode; ShowSearchDimension(); return false;
        }
        function SaveSession() {
            PageMethods.SaveSessionWeb(ctl('cboToWarehouse').value, ctl('txtRemarks').value, ctl('txtNoofBox').value, ctl('txtPrfNo').value);
        }
        WhenReady(function () {
            var ids = ['txtRemarks', 'txtNoofBox', 'txtPrfNo'];
            for (var i = 0; i < ids.length; i++) { var c = ctl(ids[i]); if (c) c.addEventListener('change', SaveSession); }
        });
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table style="width: 100%"><tr>
    <td style="vertical-align: top">
    <table class="doc">
        <tr>
            <td class="lbl">From Warehouse</td>
            <td><asp:DropDownList ID="cboFromWarehouse" runat="server"></asp:DropDownList></td>
            <td class="lbl">Document No.</td>
            <td><asp:TextBox ID="txtTransNo" runat="server"></asp:TextBox>
                <asp:Label ID="lblStatus" runat="server"></asp:Label>
                <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label></td>
        </tr>
        <tr>
            <td class="lbl">To Warehouse</td>
            <td><asp:DropDownList ID="cboToWarehouse" runat="server"></asp:DropDownList></td>
            <td class="lbl">Posting Date</td>
            <td><asp:TextBox ID="txtTransDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtTransDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td class="lbl">PRF No.</td>
            <td><asp:TextBox ID="txtPrfNo" runat="server"></asp:TextBox></td>
            <td class="lbl">Document Date</td>
            <td><asp:TextBox ID="txtDocumentDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtDocumentDate" Format="MM/dd/yyyy" /></td>
        </tr>
    </table>
    </td>
    </tr></table>

    <div style="display: none">
        <asp:TextBox ID="txtRow" runat="server"></asp:TextBox>
        <asp:TextBox ID="txtDimCode" runat="server"></asp:TextBox>
    </div>

    <p>
        <asp:Button ID="btnAddItem" runat="server" Text="Add Item" OnClick="EditRecord" OnClientClick="ShowSearchItem(); return false;" />
        Barcode <asp:TextBox ID="txtItemSerialNo" runat="server"></asp:TextBox>
        <asp:Button ID="btnAddItemBySerial" runat="server" Text="Add" />
        <asp:Button ID="btnEditList" runat="server" Text="Edit List" />
        <asp:Button ID="btnApplyChanges" runat="server" Text="Apply Changes" />
    </p>
    <div style="overflow-x: auto">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkSerial" runat="server" CommandName="Select" Text="Serial/Batch"></asp:LinkButton>
                    <asp:Label ID="lblLineID" runat="server" Text='<%# Eval("lineID") %>' style="display: none"></asp:Label>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
            <asp:BoundField DataField="itemnm" HeaderText="Description" />
            <asp:TemplateField HeaderText="Quantity">
                <ItemTemplate>
                    <asp:Label ID="lblItemQty" runat="server" Text='<%# Eval("qty") %>' Visible="false"></asp:Label>
                    <asp:TextBox ID="txtItemQty" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="availableQty" HeaderText="Available" ItemStyle-HorizontalAlign="Right" />
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" OnClick="DeleteRecord" CommandArgument='<%# Eval("lineID") %>'
                        OnClientClick="return confirm('Delete this line?');"></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="User Fields"></asp:TemplateField>
            <asp:BoundField DataField="manageItemBy" HeaderText="Managed By" />
            <asp:BoundField DataField="uomCode" HeaderText="UoM" />
            <asp:BoundField DataField="fromwarehouse" HeaderText="From" />
            <asp:BoundField DataField="wrhse" HeaderText="To" />
            <asp:TemplateField HeaderText="Dimension 1">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode" runat="server"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 1);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 2">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode2" runat="server"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 2);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 3">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode3" runat="server"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 3);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 4">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode4" runat="server"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 4);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Dimension 5">
                <ItemTemplate>
                    <asp:TextBox ID="txtOcrCode5" runat="server"></asp:TextBox>
                    <a href="#" class="noloader" onclick="return OpenDimension(this, 5);">...</a>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    </div>

    <table class="doc">
        <tr><td class="lbl">Total Quantity</td><td><asp:Label ID="lblTotalQty" runat="server"></asp:Label></td></tr>
        <tr><td class="lbl">No. of Boxes</td><td><asp:TextBox ID="txtNoofBox" runat="server"></asp:TextBox></td></tr>
        <tr><td class="lbl">Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Width="300px"></asp:TextBox></td></tr>
    </table>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnPost" runat="server" Text="Post" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </asp:Panel>

    <%-- item search --%>
    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Search Item</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="20" OnPageIndexChanging="OnPageIndexChanging">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="itmcode" HeaderText="Code" />
                    <asp:BoundField DataField="itmnme" HeaderText="Name" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" OnClientClick="ShowLoader();" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>

    <%-- serial / batch selection --%>
    <div id="divSerial" class="modal"><div class="modal-content">
        <h5>Serial / Batch Numbers</h5>
        <table class="doc">
            <tr><td class="lbl">Item</td><td><asp:TextBox ID="txtItemCodePop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemNamePop" runat="server" ReadOnly="true"></asp:TextBox></td></tr>
            <tr><td class="lbl">Quantity</td><td><asp:TextBox ID="txtItemQtyPop" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:TextBox ID="txtItemLineID" runat="server" style="display: none"></asp:TextBox></td></tr>
        </table>
        <asp:Label ID="lblSerialPopStat" runat="server" ForeColor="Red"></asp:Label><br />
        <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:GridView ID="gvSerial" runat="server" AutoGenerateColumns="false" CssClass="grid">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="serialNo" HeaderText="Serial/Batch No." />
                <asp:BoundField DataField="expirationdate" HeaderText="Expiration" />
                <asp:BoundField DataField="remqty" HeaderText="Available" />
                <asp:TemplateField HeaderText="Selected">
                    <ItemTemplate><asp:TextBox ID="txtSelected" runat="server" Text='<%# Eval("qty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        Total selected: <asp:Label ID="lblTotalSelected" runat="server"></asp:Label>
        <p>
            <asp:Button ID="btnAddSerialNoPop" runat="server" Text="Save" />
            <input type="button" value="Close" onclick="HideSerialPop();" />
        </p>
    </div></div>

    <%-- dimension search --%>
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
