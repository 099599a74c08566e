<%@ Page Title="Delivery List Report" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.DeliveryListRForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowSearchCustomer() { ShowPopup('divSearchCustomer'); }
        function HideSearchCustomer() { HidePopup('divSearchCustomer'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Delivery List Report</h3>
    <div class="criteria">
        From <asp:TextBox ID="txtFromDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtFromDate" Format="yyyy/MM/dd" />
        To <asp:TextBox ID="txtToDate" runat="server"></asp:TextBox>
        <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtToDate" Format="yyyy/MM/dd" />
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnClearFilter" runat="server" Text="Clear Filter" />
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
    </div>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:BoundField DataField="transDate" HeaderText="Posting Date" DataFormatString="{0:yyyy/MM/dd}" />
            <asp:BoundField DataField="transno" HeaderText="Document No." />
            <asp:BoundField DataField="drNo" HeaderText="DR No." />
            <asp:BoundField DataField="customername" HeaderText="Customer" />
            <asp:BoundField DataField="SONo" HeaderText="SO No." />
        </Columns>
    </asp:GridView>

    <div id="divSearchCustomer" class="modal">
        <div class="modal-content">
            <h5>Search Customer</h5>
            <asp:TextBox ID="txtSearchCustomer" runat="server"></asp:TextBox>
            <asp:Button ID="btnSearchCustomer" runat="server" Text="Search" />
            <input type="button" value="Close" onclick="HideSearchCustomer();" />
            <asp:UpdatePanel ID="UpdatePanelCustomer" runat="server" UpdateMode="Conditional"><ContentTemplate>
                <asp:GridView ID="gvCustomerList" runat="server" AutoGenerateColumns="false" CssClass="grid">
                    <Columns>
                        <asp:BoundField DataField="code" HeaderText="Code" />
                        <asp:BoundField DataField="customerName" HeaderText="Name" />
                        <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
                        <asp:BoundField DataField="currencyCode" HeaderText="Currency" />
                        <asp:CommandField ShowSelectButton="true" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
            <Triggers><asp:PostBackTrigger ControlID="gvCustomerList" /></Triggers>
            </asp:UpdatePanel>
        </div>
    </div>
</asp:Content>
