<%@ Page Title="Vendor List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.VendorListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        // The print buttons set Session("reportype") in a partial postback; the list report opens after it.
        var printList = false;
        WhenReady(function () {
            Sys.WebForms.PageRequestManager.getInstance().add_endRequest(function (s, a) {
                if (printList && !a.get_error()) window.open('../Reports/CustomerVendorListReportForm.aspx', '_blank');
                printList = false;
            });
        });
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Code or name"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnCreateNewTop" runat="server" Text="New" />
        <asp:Button ID="btnPrintTop" runat="server" Text="Print" OnClientClick="printList = true;" />
    </asp:Panel>
    <asp:UpdatePanel ID="UpdatePanelPrint" runat="server">
        <ContentTemplate></ContentTemplate>
        <Triggers>
            <asp:AsyncPostBackTrigger ControlID="btnPrintTop" EventName="Click" />
            <asp:AsyncPostBackTrigger ControlID="btnPrint" EventName="Click" />
        </Triggers>
    </asp:UpdatePanel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No vendors.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="code" HeaderText="Code" />
            <asp:BoundField DataField="VendorName" HeaderText="Vendor Name" />
            <asp:BoundField DataField="paymentTerms" HeaderText="Payment Terms" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNew" runat="server" Text="New" />
    <asp:Button ID="btnPrint" runat="server" Text="Print" OnClientClick="printList = true;" />
</asp:Content>
