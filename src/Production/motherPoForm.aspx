<%@ Page Title="Parent Production" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.MotherPOForm" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css">
        .doc td { padding: 2px 6px; vertical-align: top; }
        .gvText { border: none; background: transparent; }
        .gvTextEdit { border: 1px solid #999; background: #fff; }
        table.grid input[type=text] { width: 70px; }
        .tabs a { display: inline-block; padding: 4px 12px; border: 1px solid #ccc; border-bottom: none; }
    </style>
    <script type="text/javascript">
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
        function ShowTab(id) {
            SetDisplay('divProduction', id === 'divProduction' ? 'block' : 'none');
            SetDisplay('divPacking', id === 'divPacking' ? 'block' : 'none');
            return false;
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <table class="doc">
        <tr>
            <td>Plant</td>
            <td><asp:DropDownList ID="cboPlant" runat="server"></asp:DropDownList></td>
            <td>Document No.</td>
            <td><asp:TextBox ID="txtDocEntry" runat="server" ReadOnly="true"></asp:TextBox>
                <asp:Label ID="lblStatus" runat="server"></asp:Label>
                <asp:Label ID="lblApprovalStatus" runat="server"></asp:Label>
                <asp:Label ID="lblAddedByUser" runat="server" style="display: none"></asp:Label></td>
        </tr>
        <tr>
            <td>Production Type</td>
            <td><asp:DropDownList ID="cboProdType" runat="server">
                    <asp:ListItem Value="Work In Progress" Text="Work In Progress"></asp:ListItem>
                    <asp:ListItem Value="Finished Goods" Text="Finished Goods"></asp:ListItem>
                </asp:DropDownList></td>
            <td>Production Date</td>
            <td><asp:TextBox ID="txtProductionDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtProductionDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Shift</td>
            <td><asp:DropDownList ID="cboShift" runat="server"></asp:DropDownList></td>
            <td>Due Date</td>
            <td><asp:TextBox ID="txtProductionDueDate" runat="server"></asp:TextBox>
                <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtProductionDueDate" Format="MM/dd/yyyy" /></td>
        </tr>
        <tr>
            <td>Loins Processed</td>
            <td><asp:TextBox ID="txtLoinsProcessed" runat="server" ReadOnly="true"></asp:TextBox></td>
            <td>Loins Rejected</td>
            <td><asp:TextBox ID="txtLoinsRejected" runat="server" ReadOnly="true"></asp:TextBox></td>
        </tr>
    </table>

    <div class="tabs">
        <a id="productiontab" runat="server" href="#" class="noloader" onclick="return ShowTab('divProduction');">Production</a>
        <a id="packingtab" runat="server" href="#" class="noloader" onclick="return ShowTab('divPacking');">Packing List</a>
    </div>
    <div id="divProduction">
        <p>
            <asp:Button ID="btnAddItem" runat="server" Text="Add Production Orders" OnClientClick="ShowSearchItem(); return false;" />
            <asp:Button ID="btnIssueForProduction" runat="server" Text="Issue for Production" />
            <asp:Button ID="btnGoodIssueList" runat="server" Text="Issued Materials" OnClientClick="SetDisplay('divGoodIssueList', 'block'); return false;" />
        </p>
        <div style="overflow-x: auto">
        <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnRowDataBound="OnRowDataBound" EmptyDataText="No production orders yet.">
            <Columns>
                <asp:CommandField ShowSelectButton="true" SelectText="Receive" />
                <asp:BoundField DataField="childPO" HeaderText="Production Order" />
                <asp:BoundField DataField="itemcode" HeaderText="Item Code" />
                <asp:BoundField DataField="itemname" HeaderText="Description" />
                <asp:BoundField DataField="qty" HeaderText="Planned" />
                <asp:BoundField DataField="openqty" HeaderText="Received" />
                <asp:BoundField DataField="UoMCode" HeaderText="UoM" />
                <asp:TemplateField HeaderText="Receipt Date">
                    <ItemTemplate><asp:TextBox ID="txtReceiptDate" runat="server" Text='<%# Eval("ReceiptDate") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Good Qty">
                    <ItemTemplate><asp:TextBox ID="txtGoodQty" runat="server" Text='<%# Eval("GoodQty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Good Warehouse">
                    <ItemTemplate>
                        <asp:Label ID="lblGoodWhse" runat="server" Text='<%# Eval("GoodWhse") %>' Visible="false"></asp:Label>
                        <asp:DropDownList ID="cboGvGoodWhse" runat="server"></asp:DropDownList>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Sample Qty">
                    <ItemTemplate><asp:TextBox ID="txtSampleQty" runat="server" Text='<%# Eval("SampleQty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Sample Warehouse">
                    <ItemTemplate>
                        <asp:Label ID="lblSampleWhse" runat="server" Text='<%# Eval("SampleWhse") %>' Visible="false"></asp:Label>
                        <asp:DropDownList ID="cboGvSampleWhse" runat="server"></asp:DropDownList>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Dented Qty">
                    <ItemTemplate><asp:TextBox ID="txtDentedQty" runat="server" Text='<%# Eval("DentedQty") %>'></asp:TextBox></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Dented Warehouse">
                    <ItemTemplate>
                        <asp:Label ID="lblDentedWhse" runat="server" Text='<%# Eval("DentedWhse") %>' Visible="false"></asp:Label>
                        <asp:DropDownList ID="cboGvDentedWhse" runat="server"></asp:DropDownList>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Status">
                    <ItemTemplate>
                        <asp:Label ID="lblStatus" runat="server" Text='<%# Eval("status") %>'></asp:Label>
                        <asp:Label ID="lblReceiptFromProduction" runat="server" Text='<%# Eval("RFP") %>' style="display: none"></asp:Label>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:LinkButton ID="lnkIssue" runat="server" Text="Issue" OnClick="ViewIssueForProd"
                            CommandArgument='<%# Eval("childPO") + ";" + Eval("itemcode") + ";" + Eval("itemname") %>'></asp:LinkButton>
                        <asp:LinkButton ID="lnkReceipt" runat="server" Text="Receipt" OnClick="ViewReceiptFromProd"
                            CommandArgument='<%# Eval("RFP") + ";" + Eval("childPO") + ";" + Eval("itemcode") %>'></asp:LinkButton>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Dimension 1"><ItemTemplate><%# Eval("ocrCode") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Dimension 2"><ItemTemplate><%# Eval("ocrCode2") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Dimension 3"><ItemTemplate><%# Eval("ocrCode3") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Dimension 4"><ItemTemplate><%# Eval("ocrCode4") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Dimension 5"><ItemTemplate><%# Eval("ocrCode5") %></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        </div>
        <div id="divGoodIssueList" style="display: none">
            <h5>Materials Issued for this Parent Order</h5>
            <asp:GridView ID="gvGoodIssueList" runat="server" AutoGenerateColumns="false" CssClass="grid" EmptyDataText="Nothing issued yet.">
                <Columns>
                    <asp:BoundField DataField="itemcd" HeaderText="Item Code" />
                    <asp:BoundField DataField="itemnm" HeaderText="Description" />
                    <asp:BoundField DataField="issued" HeaderText="Issued" />
                    <asp:BoundField DataField="wrhse" HeaderText="Warehouse" />
                    <asp:BoundField DataField="uprice" HeaderText="Unit Price" />
                    <asp:BoundField DataField="totalprice" HeaderText="Total" />
                </Columns>
            </asp:GridView>
        </div>
    </div>
    <div id="divPacking" style="display: none">
        <p><asp:Button ID="btnAddPackingItem" runat="server" Text="Add Packing Item" OnClientClick="ShowSearchItem(); return false;" /></p>
        <asp:GridView ID="gvPackingList" runat="server" AutoGenerateColumns="true" CssClass="grid" OnRowDataBound="OnRowPackingDataBound" EmptyDataText="No packing items."></asp:GridView>
    </div>

    <asp:Panel ID="ActionPanel" runat="server">
        <asp:Button ID="btnEdit" runat="server" Text="Edit" Visible="false" />
        <asp:Button ID="btnPost" runat="server" Text="Save" OnClientClick="ShowLoader();" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <span class="dropdown">
            <button id="btnPrints" runat="server" type="button" onclick="ToggleDropdown('ulPrint');">Print &#9662;</button>
            <ul id="ulPrint" runat="server" class="dropdown-menu" style="left: 0; right: auto"></ul>
        </span>
        <asp:Button ID="btnBack" runat="server" Text="Back to List" />
    </asp:Panel>

    <div id="divSearchItem" class="modal"><div class="modal-content">
        <h5>Production Orders of the Plant</h5>
        <asp:UpdatePanel ID="UpdatePanelItem" runat="server"><ContentTemplate>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                <Columns>
                    <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkRow" runat="server" /></ItemTemplate></asp:TemplateField>
                    <asp:BoundField DataField="transno" HeaderText="Production Order" />
                    <asp:BoundField DataField="productno" HeaderText="Product No." />
                    <asp:BoundField DataField="itmnme" HeaderText="Product" />
                    <asp:BoundField DataField="startDate" HeaderText="Start" DataFormatString="{0:MM/dd/yyyy}" />
                    <asp:BoundField DataField="endDate" HeaderText="Due" DataFormatString="{0:MM/dd/yyyy}" />
                </Columns>
            </asp:GridView>
            <asp:Button ID="btnSelect" runat="server" Text="Add Selected" />
        </ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnSelect" /></Triggers></asp:UpdatePanel>
    </div></div>
</asp:Content>
