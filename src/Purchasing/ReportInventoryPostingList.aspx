<%@ Page Title="Inventory Posting List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReportInventoryPostingList" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchItem() { ShowPopup('divSearchItem'); }
        function HideSearchItem() { HidePopup('divSearchItem'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Inventory Posting List</h3>
    <div class="criteria">
        Item <asp:TextBox ID="txtItemname" runat="server" ReadOnly="true"></asp:TextBox>
        <a id="lnkSearchItem" runat="server" href="#" class="noloader" onclick="ShowSearchItem(); return false;">Search</a>
        <asp:Label ID="lblitemCode" runat="server"></asp:Label>
        From <asp:TextBox ID="txtFromDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFromDate" Format="yyyy/MM/dd" />
        To <asp:TextBox ID="txtToDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtToDate" Format="yyyy/MM/dd" />
        <asp:Button ID="btnSearch" runat="server" Text="Search" OnClick="btnSearch_Click" />
        <asp:Button ID="btnClearFilter" runat="server" Text="Clear Filter" OnClick="btnClearFilter_Click" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" OnClick="btnPrint_Click" />
        <ul id="ulPrint" runat="server" class="dropdown-menu" style="display: none"></ul>
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" CssClass="grid"
        OnSorting="OnSorting" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="postingdate" HeaderText="Posting Date" SortExpression="postingdate" />
            <asp:BoundField DataField="Document" HeaderText="Document" SortExpression="Document" />
            <asp:BoundField DataField="warehouseCode" HeaderText="Warehouse" SortExpression="warehouseCode" />
            <asp:BoundField DataField="itemname" HeaderText="Item" SortExpression="itemname" />
            <asp:BoundField DataField="inventoryUoM" HeaderText="UoM" SortExpression="inventoryUoM" />
            <asp:BoundField DataField="beginQty" HeaderText="Begin Qty" SortExpression="beginQty" DataFormatString="{0:N2}" />
            <asp:BoundField DataField="InQty" HeaderText="In" SortExpression="InQty" DataFormatString="{0:N2}" />
            <asp:BoundField DataField="OutQty" HeaderText="Out" SortExpression="OutQty" DataFormatString="{0:N2}" />
            <asp:BoundField DataField="Balance" HeaderText="Balance" SortExpression="Balance" DataFormatString="{0:N2}" />
            <asp:BoundField DataField="priceAfterDesc" HeaderText="Price" SortExpression="priceAfterDesc" DataFormatString="{0:N2}" />
        </Columns>
    </asp:GridView>

    <div id="divSearchItem" class="modal">
        <div class="modal-content">
            <h5>Search Item</h5>
            <asp:TextBox ID="txtSearchItem" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchItem" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchItem();" />
            <asp:UpdatePanel ID="UpdatePanelItem" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvItemList" runat="server" AutoGenerateColumns="false" CssClass="grid" OnSelectedIndexChanged="gvItemList_SelectedIndexChanged">
                    <Columns>
                        <asp:BoundField DataField="itmcode" HeaderText="Item Code" />
                        <asp:BoundField DataField="itmnme" HeaderText="Item Name" />
                        <asp:CommandField ShowSelectButton="true" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvItemList" /></Triggers>
            </asp:UpdatePanel>
            <asp:Button ID="btnSelect" runat="server" Text="Select" style="display: none" />
        </div>
    </div>
</asp:Content>
