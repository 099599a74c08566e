<%@ Page Title="Return List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ReturnListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="transno" HeaderText="Trans. No." />
            <asp:BoundField DataField="transDate" HeaderText="Date" />
            <asp:BoundField DataField="CMNo" HeaderText="CM No." />
            <asp:BoundField DataField="docttl" HeaderText="Amount Refunded" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
