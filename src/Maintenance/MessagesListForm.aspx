<%@ Page Title="Messages" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.MessageListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <h3>Messages</h3>
    <asp:Panel ID="panelSearch" runat="server" DefaultButton="btnSearch">
        <asp:TextBox ID="txtSearch" runat="server" placeholder="Subject, sender, document no. or text"></asp:TextBox>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnNew" runat="server" Text="New" />
    </asp:Panel>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" CssClass="grid"
        OnSelectedIndexChanged="OnSelectedIndexChanged" OnPageIndexChanging="OnPageIndexChanging" EmptyDataText="No messages.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <a href="#" class="noloader" onclick="LoadMessage('<%# Eval("code") %>'); return false;">Open</a>
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="code" HeaderText="No." />
            <asp:BoundField DataField="subject" HeaderText="Subject" />
            <asp:BoundField DataField="UserText" HeaderText="Message" />
            <asp:BoundField DataField="fromUsercd" HeaderText="From" />
            <asp:BoundField DataField="dtAdded" HeaderText="Date" DataFormatString="{0:dd MMM yyyy HH:mm}" />
            <asp:TemplateField HeaderText="Document">
                <ItemTemplate>
                    <asp:LinkButton ID="lnkDocument" runat="server" Text='<%# Eval("transNo") %>'
                        CommandArgument='<%# Eval("transNo") + ";" + Eval("subject") %>' OnClick="RedirectToDocument"></asp:LinkButton>
                </ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
</asp:Content>
