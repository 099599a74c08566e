<%@ Page Title="Home" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="BeldeTix._default" %>

<asp:Content ID="HeaderContent" runat="server" ContentPlaceHolderID="HeadContent">
</asp:Content>
<asp:Content ID="BodyContent" runat="server" ContentPlaceHolderID="MainContent">
    <div id="graphSoPo" runat="server">
        <input type="hidden" id="chartDbName" value="<%= Session["dbName"] %>" />
        <div style="display: inline-block; vertical-align: top; margin: 0 16px 16px 0; background: #fff; border: 1px solid #ddd; padding: 8px;">
            <h4 style="margin: 0 0 6px 0;">Purchasing, last 7 days</h4>
            <canvas id="chartPurchase" width="460" height="260"></canvas>
            <div id="chartPurchaseNote" class="text-muted"></div>
        </div>
        <div style="display: inline-block; vertical-align: top; margin: 0 16px 16px 0; background: #fff; border: 1px solid #ddd; padding: 8px;">
            <h4 style="margin: 0 0 6px 0;">Sales, last 7 days</h4>
            <canvas id="chartSales" width="460" height="260"></canvas>
            <div id="chartSalesNote" class="text-muted"></div>
        </div>
        <script type="text/javascript">
            // Open and closed documents per type, from WebService1 (PreparePurchase, PrepareSales).
            function DrawBars(canvasId, labels, open, closed) {
                var c = document.getElementById(canvasId), g = c.getContext('2d');
                var left = 36, bottom = c.height - 40, top = 10, w = c.width - left - 10;
                var max = 1, i;
                for (i = 0; i < labels.length; i++) max = Math.max(max, open[i], closed[i]);
                g.clearRect(0, 0, c.width, c.height);
                g.font = '11px Arial'; g.strokeStyle = '#999'; g.fillStyle = '#333';
                g.beginPath(); g.moveTo(left, top); g.lineTo(left, bottom); g.lineTo(left + w, bottom); g.stroke();
                g.fillText(String(max), 4, top + 8); g.fillText('0', 4, bottom);
                var slot = w / Math.max(labels.length, 1), bw = Math.min(28, slot / 3);
                for (i = 0; i < labels.length; i++) {
                    var x = left + i * slot + slot / 2 - bw, ho = (bottom - top) * open[i] / max, hc = (bottom - top) * closed[i] / max;
                    g.fillStyle = '#ffb300'; g.fillRect(x, bottom - ho, bw, ho);
                    g.fillStyle = '#00897b'; g.fillRect(x + bw, bottom - hc, bw, hc);
                    g.fillStyle = '#333';
                    g.fillText(String(open[i]), x, bottom - ho - 2); g.fillText(String(closed[i]), x + bw, bottom - hc - 2);
                    g.fillText(labels[i], x + bw / 2, bottom + 14);
                }
                g.fillStyle = '#ffb300'; g.fillRect(left, bottom + 24, 10, 10); g.fillStyle = '#333'; g.fillText('Open', left + 14, bottom + 33);
                g.fillStyle = '#00897b'; g.fillRect(left + 60, bottom + 24, 10, 10); g.fillStyle = '#333'; g.fillText('Closed', left + 74, bottom + 33);
            }
            function LoadChart(method, canvasId, types, openKey, closedKey) {
                var x = new XMLHttpRequest();
                x.open('POST', 'WebService1.asmx/' + method, true);
                x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
                x.onload = function () {
                    var note = document.getElementById(canvasId + 'Note');
                    if (x.status !== 200) { note.innerHTML = 'The chart could not be loaded.'; return; }
                    var d = JSON.parse(x.responseText).d, rows = d === 'NO RECORDS' ? [] : JSON.parse(d);
                    var open = [], closed = [], i, j;
                    for (i = 0; i < types.length; i++) { open.push(0); closed.push(0); }
                    for (j = 0; j < rows.length; j++) {
                        i = types.indexOf(rows[j].doctype);
                        if (i >= 0) { open[i] += Number(rows[j][openKey]); closed[i] += Number(rows[j][closedKey]); }
                    }
                    DrawBars(canvasId, types, open, closed);
                    note.innerHTML = rows.length === 0 ? 'No records in the last 7 days.' : '';
                };
                x.send(JSON.stringify({ dbname: document.getElementById('chartDbName').value }));
            }
            LoadChart('PreparePurchase', 'chartPurchase', ['PR', 'PQ', 'PO', 'GR'], 'OpenPR', 'ClosedPR');
            LoadChart('PrepareSales', 'chartSales', ['SQ', 'SO', 'DR', 'AR'], 'OpenSA', 'ClosedSA');
        </script>
    </div>

    <div id="DuePM" runat="server">
        <h4>Preventive maintenance due this week</h4>
    </div>
    <asp:GridView ID="gvlist" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSorting="OnSorting" CssClass="grid"
        EmptyDataText="No preventive maintenance is due this week.">
        <Columns>
            <asp:BoundField DataField="id" HeaderText="ID" SortExpression="id" />
            <asp:BoundField DataField="customerName" HeaderText="Customer" SortExpression="customerName" />
            <asp:BoundField DataField="itemName" HeaderText="Item" SortExpression="itemName" />
            <asp:BoundField DataField="manufacturerSN" HeaderText="Mfr. Serial No." SortExpression="manufacturerSN" />
            <asp:BoundField DataField="internalSN" HeaderText="Serial No." SortExpression="internalSN" />
            <asp:BoundField DataField="ContactNumber" HeaderText="Contact No." SortExpression="ContactNumber" />
            <asp:BoundField DataField="Address" HeaderText="Address" SortExpression="Address" />
            <asp:BoundField DataField="firstPM" HeaderText="1st PM" SortExpression="firstPM" />
            <asp:BoundField DataField="secondPM" HeaderText="2nd PM" SortExpression="secondPM" />
            <asp:BoundField DataField="thirdPM" HeaderText="3rd PM" SortExpression="thirdPM" />
            <asp:BoundField DataField="fourthPM" HeaderText="4th PM" SortExpression="fourthPM" />
            <asp:CommandField ShowSelectButton="true" SelectText="Open" />
        </Columns>
    </asp:GridView>
</asp:Content>
