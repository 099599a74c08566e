<%@ Page Title="Payment Types" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.PaymentTypeListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="paycd" HeaderText="Code" />
            <asp:BoundField DataField="paynm" HeaderText="Name" />
            <asp:BoundField DataField="Type" HeaderText="Type" />
            <asp:BoundField DataField="pricelist" HeaderText="Price List" />
            <asp:BoundField DataField="hold" HeaderText="Hold" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNew" runat="server" Text="New" />
</asp:Content>
