<%@ Page Title="Item Price Management" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix.ItemPriceListForm" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
    <style type="text/css"> .form td { padding: 2px 6px; } </style>
    <script type="text/javascript">
        // Item and branch look-ups: the page methods answer "name||code"; a pick keeps the code in the
        // hidden field and selects it in the list the page saves by (the item list is filtered first
        // when it does not hold the item).
        function LookUp(box, method) {
            var list = document.getElementById(box.getAttribute('list'));
            if (box.value.length < 1) return;
            PageMethods[method](box.value, function (r) {
                list.innerHTML = '';
                r.forEach(function (s) {
                    var p = s.split('||'), o = document.createElement('option');
                    o.value = p[0]; o.setAttribute('data-code', p[1]); list.appendChild(o);
                });
            });
        }
        function Picked(box, hidden, combo, filter) {
            var opts = document.getElementById(box.getAttribute('list')).options;
            for (var i = 0; i < opts.length; i++) {
                if (opts[i].value != box.value) continue;
                var code = opts[i].getAttribute('data-code'), c = ctl(combo), found = false;
                ctl(hidden).value = code;
                for (var j = 0; j < c.options.length; j++) if (c.options[j].value == code) found = true;
                if (found) c.value = code; else if (filter) ctl(filter).click();
                return;
            }
        }
    </script>
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <datalist id="listItems"></datalist>
    <datalist id="listBranches"></datalist>
    <table class="form">
        <tr><td>Item</td><td>
            <asp:UpdatePanel ID="UpdatePanelItem" runat="server">
                <ContentTemplate>
                    <asp:TextBox ID="txtItem" runat="server" list="listItems" autocomplete="off" placeholder="Item name"
                        oninput="LookUp(this, 'SearchItem');" onchange="Picked(this, 'hfItemId', 'cboItem', 'btnFilter');"></asp:TextBox>
                    <asp:Button ID="btnFilter" runat="server" Text="Filter" />
                    <asp:HiddenField ID="hfItemId" runat="server" />
                    <asp:DropDownList ID="cboItem" runat="server"></asp:DropDownList>
                </ContentTemplate>
            </asp:UpdatePanel></td></tr>
        <tr><td>Branch</td><td>
            <asp:TextBox ID="txtBranch" runat="server" list="listBranches" autocomplete="off" placeholder="Branch name"
                oninput="LookUp(this, 'SearchBranch');" onchange="Picked(this, 'hfBranchId', 'cboWarehouse', null);"></asp:TextBox>
            <asp:HiddenField ID="hfBranchId" runat="server" />
            <asp:DropDownList ID="cboWarehouse" runat="server"></asp:DropDownList>
            <asp:Button ID="btnDisplay" runat="server" Text="Display" />
            <asp:Button ID="btnDisplay0" runat="server" Text="Display" Visible="false" /></td></tr>
    </table>
    <br />
    <asp:GridView ID="gvList" runat="server" AutoGenerateColumns="false" CssClass="grid" Enabled="false">
        <Columns>
            <asp:BoundField DataField="id" HeaderText="ID" />
            <asp:BoundField DataField="pricelist" HeaderText="Price List" />
            <asp:TemplateField HeaderText="Base Price">
                <ItemTemplate><asp:TextBox ID="txtPrice" runat="server" Width="90px" Text='<%# Eval("oldprice") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Markup %">
                <ItemTemplate><asp:TextBox ID="txtMrkuppercent" runat="server" Width="60px" Text='<%# Eval("mrkuppercent") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Price">
                <ItemTemplate><asp:TextBox ID="txtMrkupprice" runat="server" Width="90px" ReadOnly="true" Text='<%# Eval("price") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Effective From">
                <ItemTemplate><asp:TextBox ID="txtDtFrom" runat="server" Width="90px" Text='<%# Eval("dtEfFrom") %>'></asp:TextBox>
                    <ajaxToolkit:CalendarExtender ID="CalendarExtenderFrom" runat="server" TargetControlID="txtDtFrom" Format="yyyy-MM-dd" /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Effective To">
                <ItemTemplate><asp:TextBox ID="txtDtTo" runat="server" Width="90px" Text='<%# Eval("dtEfTo") %>'></asp:TextBox>
                    <ajaxToolkit:CalendarExtender ID="CalendarExtenderTo" runat="server" TargetControlID="txtDtTo" Format="yyyy-MM-dd" /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Special Price">
                <ItemTemplate><asp:TextBox ID="txtSpecialprice" runat="server" Width="90px" Text='<%# Eval("specialprice") %>'></asp:TextBox></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <p>
        <asp:Button ID="btnAddNew" runat="server" Text="Add New" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </p>
    <ajaxToolkit:ConfirmButtonExtender ID="cbe" runat="server" TargetControlID="btnDelete" ConfirmText="Delete these prices?" />

    <%-- message pop-up --%>
    <asp:Button ID="btnMessagePopupTargetButton" runat="server" style="display: none" />
    <ajaxToolkit:ModalPopupExtender ID="mpeMessagePopup" runat="server" TargetControlID="btnMessagePopupTargetButton"
        PopupControlID="pnlMessageBox" OkControlID="btnOk" DropShadow="true" />
    <asp:Panel ID="pnlMessageBox" runat="server" CssClass="modal-content">
        <h5><asp:Label ID="lblMessagePopupHeading" runat="server"></asp:Label>
            <asp:LinkButton ID="LinkButton1" runat="server" CssClass="float-right noloader" OnClientClick="ajt.hide(this.parentNode.parentNode.id); return false;">&times;</asp:LinkButton></h5>
        <asp:Literal ID="ltrMessagePopupImage" runat="server"></asp:Literal>
        <asp:Label ID="lblMessagePopupText" runat="server"></asp:Label>
        <p><asp:LinkButton ID="btnOk" runat="server" Text="OK" CssClass="noloader"></asp:LinkButton>
            <asp:LinkButton ID="btnOk2" runat="server" Text="OK" CssClass="noloader" Visible="false"></asp:LinkButton></p>
    </asp:Panel>

    <%-- yes/no pop-up --%>
    <ajaxToolkit:ModalPopupExtender ID="mpe" runat="server" TargetControlID="btnMessagePopupTargetButton" PopupControlID="pnlPopup" CancelControlID="btnNo" />
    <asp:Panel ID="pnlPopup" runat="server" CssClass="modal-content">
        <p>Are you sure?</p>
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
        <asp:Button ID="btnNo" runat="server" Text="No" />
    </asp:Panel>
</asp:Content>
