<%@ Page Title="Acquisition Method List" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.AcquisitionListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No records.">
        <Columns>
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            <asp:BoundField DataField="code" HeaderText="Code" />
            <asp:BoundField DataField="description" HeaderText="Short Description" />
            <asp:BoundField DataField="Name" HeaderText="Name" />
        </Columns>
    </asp:GridView>
    <br />
    <asp:Button ID="btnNew" runat="server" Text="New" />
</asp:Content>
