<%@ Page Title="Monthly Consumption Forecast" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.MonthlyConsumptionForecastForm" %>

<asp:Content ID="HeadContent" runat="server" ContentPlaceHolderID="HeadContent">
    <script type="text/javascript">
        function ShowDeleteMch() { ShowPopup('divDeleteMch'); }
        function HideDeleteMch() { HidePopup('divDeleteMch'); }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <p>
        ID <asp:TextBox ID="txtId" runat="server" ReadOnly="true" Width="60px"></asp:TextBox>
        Main Group <asp:DropDownList ID="cboMainGroup" runat="server"></asp:DropDownList>
        Item Group <asp:DropDownList ID="cboItemGroup" runat="server"></asp:DropDownList>
        <asp:Button ID="btnSearch" runat="server" Text="List Items" />
        <asp:Button ID="btnEditList" runat="server" Text="Change Filter" />
    </p>
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" AllowPaging="true" PageSize="500" AllowSorting="true"
        OnPageIndexChanging="OnPageIndexChanging" OnSorting="OnSorting" EmptyDataText="No item.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate><asp:Label ID="lblId" runat="server" Text='<%# Eval("ml_id") %>' Visible="false"></asp:Label></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="name" HeaderText="Main Group" />
            <asp:BoundField DataField="shortName" HeaderText="Item Group" />
            <asp:BoundField DataField="itmcode" HeaderText="Item Code" SortExpression="itmcode" />
            <asp:BoundField DataField="itmnme" HeaderText="Description" SortExpression="itmnme" />
            <asp:BoundField DataField="purchasingUoM" HeaderText="UoM" />
            <asp:BoundField DataField="U_APN1" HeaderText="APN 1" />
            <asp:BoundField DataField="U_APN2" HeaderText="APN 2" />
            <asp:TemplateField HeaderText="Monthly Forecast">
                <ItemTemplate><asp:TextBox ID="txtForecast" runat="server" Text='<%# Eval("forecast") %>' Width="70px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Lead Time">
                <ItemTemplate><asp:TextBox ID="txtLeadTime" runat="server" Text='<%# Eval("leadtime") %>' Width="60px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Order Interval">
                <ItemTemplate><asp:TextBox ID="txtOrderInterval" runat="server" Text='<%# Eval("orderinterval") %>' Width="60px"></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnDelete" runat="server" Text="Deactivate" />
        <asp:Button ID="btnCancel" runat="server" Text="Back to List" />
    </p>

    <%-- deactivate confirmation --%>
    <div id="divDeleteMch" class="modal">
        <div class="modal-content">
            <h5>Deactivate this consumption forecast?</h5>
            <asp:Button ID="btnConfirmDelete" runat="server" Text="Deactivate" />
            <input type="button" value="Cancel" onclick="HideDeleteMch();" />
        </div>
    </div>
</asp:Content>
