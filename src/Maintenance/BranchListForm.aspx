<%@ Page Title="Branch List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.BranchListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="brCode" HeaderText="Code" />
            <asp:BoundField DataField="brNme" HeaderText="Name" />
            <asp:BoundField DataField="Type" HeaderText="Type" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNewBranch" runat="server" Text="New" />
</asp:Content>
