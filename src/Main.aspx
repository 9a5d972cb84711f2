<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Main.aspx.vb" Inherits="AgroNest.Main" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>AgroNest</title>
    <style>
        body { font-family: sans-serif; background-size: cover; }
        nav a { margin-right: .6em; }
        table { border-collapse: collapse; margin: .5em 0; background: #fff; }
        td, th { border: 1px solid #999; padding: 2px 6px; }
        label { display: inline-block; margin: 2px 8px 2px 0; }
        #msg { font-weight: bold; }
        .low { background: #fdd; }
        @media print { nav, #msg, form, button { display: none; } }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <h1>AgroNest <asp:LinkButton ID="btnLogout" runat="server" OnClick="btnLogout_Click">Logout</asp:LinkButton></h1>
    </form>
    <nav>
        <a href="#dashboard">Dashboard</a><a href="#settings">Shop settings</a><a href="#items">Items</a><a href="#suppliers">Suppliers</a><a href="#customers">Customers</a><a href="#expenses">Expenses</a>
        <a href="#purchase">Purchase entry</a><a href="#purchases">Purchase history</a><a href="#billing">Billing</a><a href="#sales">Sales history</a><a href="#ledger">Customer ledger</a>
        <a href="#daily">Daily report</a><a href="#monthly">Monthly report</a><a href="#stock">Stock report</a><a href="#expiring">Expiring items</a>
    </nav>
    <p id="msg"></p>

    <section id="dashboard">
        <h2>Dashboard</h2>
        <label>Date <input type="date" id="dash-date" onchange="loadDashboard()" /></label>
        <table id="t-dash"></table>
        <h3>Sales of the last 7 days</h3><table id="t-weekly"></table>
        <h3>Top products</h3><table id="t-top"></table>
    </section>

    <section id="settings">
        <h2>Shop settings</h2>
        <div id="f-settings">
            <label>Shop name <input name="ShopName" /></label><label>Address <input name="Address" /></label>
            <label>Phone <input name="Phone" /></label><label>Email <input name="Email" /></label>
            <label>GSTIN <input name="GSTIN" /></label><label>UPI ID <input name="UPI_ID" /></label>
            <label>Theme image URL <input name="ThemeImageURL" /></label>
        </div>
        <button type="button" onclick="saveSettings()">Save</button>
    </section>

    <section id="items">
        <h2>Items</h2>
        <div id="f-item">
            <input type="hidden" name="ItemID" value="0" />
            <label>Item name <input name="ItemName" /></label><label>Packing <input name="Packing" /></label>
            <label>Company <input name="Company" /></label><label>HSN code <input name="HSNCode" /></label>
            <label>Purchase rate <input type="number" step="0.01" name="PurchaseRate" /></label>
            <label>Selling rate <input type="number" step="0.01" name="SellingRate" /></label>
            <label>MRP <input type="number" step="0.01" name="MRP" /></label>
            <label>Min stock level <input type="number" name="MinStockLevel" value="0" /></label>
            <span id="item-stock"></span>
        </div>
        <button type="button" onclick="save('item')">Save item</button> <button type="button" onclick="clear_('f-item')">New</button>
        <table id="t-item"></table>
    </section>

    <section id="suppliers">
        <h2>Suppliers</h2>
        <div id="f-supplier">
            <input type="hidden" name="SupplierID" value="0" />
            <label>Supplier name <input name="SupplierName" /></label><label>Mobile <input name="Mobile" /></label>
            <label>Address <input name="Address" /></label><label>GSTIN <input name="GSTIN" /></label>
        </div>
        <button type="button" onclick="save('supplier')">Save supplier</button> <button type="button" onclick="clear_('f-supplier')">New</button>
        <table id="t-supplier"></table>
    </section>

    <section id="customers">
        <h2>Customers</h2>
        <div id="f-customer">
            <input type="hidden" name="CustomerID" value="0" />
            <label>Customer name <input name="CustomerName" /></label><label>Mobile <input name="Mobile" /></label>
            <label>Address <input name="Address" /></label>
        </div>
        <button type="button" onclick="save('customer')">Save customer</button> <button type="button" onclick="clear_('f-customer')">New</button>
        <table id="t-customer"></table>
    </section>

    <section id="expenses">
        <h2>Expenses</h2>
        <div id="f-expense">
            <label>Date <input type="date" name="ExpenseDate" /></label><label>Category <input name="Category" /></label>
            <label>Amount <input type="number" step="0.01" name="Amount" /></label><label>Description <input name="Description" /></label>
        </div>
        <button type="button" onclick="saveExpense()">Save expense</button>
        <p><label>From <input type="date" id="exp-from" /></label><label>To <input type="date" id="exp-to" /></label>
            <button type="button" onclick="loadExpenses()">Show</button></p>
        <table id="t-expense"></table>
    </section>

    <section id="purchase">
        <h2>Purchase entry</h2>
        <label>Supplier <select id="pur-supplier"></select></label><label>Invoice number <input id="pur-invoice" /></label>
        <label>Invoice date <input type="date" id="pur-date" /></label>
        <table id="pur-lines"><tr><th>Item</th><th>Batch</th><th>Expiry</th><th>Quantity</th><th>Rate</th><th>Amount</th></tr></table>
        <button type="button" onclick="addLine('pur')">Add line</button>
        <p>Total: <b id="pur-total">0.00</b></p>
        <button type="button" onclick="savePurchase()">Save purchase</button>
    </section>

    <section id="purchases">
        <h2>Purchase history</h2>
        <table id="t-purchases"></table>
        <div id="pur-detail"></div>
    </section>

    <section id="billing">
        <h2>Billing</h2>
        <label>Customer <select id="bill-customer" onchange="pickCustomer()"></select></label>
        <label><input type="checkbox" id="bill-credit" /> Credit sale</label>
        <label>Name <input id="bill-name" /></label><label>Mobile <input id="bill-mobile" /></label>
        <label>Date <input type="date" id="bill-date" /></label>
        <table id="bill-lines"><tr><th>Item</th><th>Quantity</th><th>Rate</th><th>Amount</th><th>In stock</th></tr></table>
        <button type="button" onclick="addLine('bill')">Add line</button>
        <p><label>Discount <input type="number" step="0.01" id="bill-discount" value="0" oninput="total('bill')" /></label>
            Total: <b id="bill-total">0.00</b></p>
        <button type="button" onclick="saveSale()">Save bill</button>
    </section>

    <section id="invoice">
        <div id="inv"></div>
        <button type="button" onclick="print()">Print</button>
    </section>

    <section id="sales">
        <h2>Sales history</h2>
        <table id="t-sales"></table>
    </section>

    <section id="ledger">
        <h2>Customer ledger</h2>
        <label>Customer <select id="led-customer" onchange="loadLedger()"></select></label>
        <p id="led-details"></p>
        <table id="t-ledger"></table>
        <h3>Receive payment</h3>
        <div id="f-payment">
            <label>Amount <input type="number" step="0.01" name="amount" /></label><label>Date <input type="date" name="paymentDate" /></label>
            <label>Remarks <input name="remarks" /></label>
        </div>
        <button type="button" onclick="savePayment()">Save payment</button>
    </section>

    <section id="daily">
        <h2>Daily report</h2>
        <label>Date <input type="date" id="day-date" onchange="loadDaily()" /></label>
        <table id="t-day"></table>
        <h3>Sales</h3><table id="t-day-sales"></table>
        <h3>Purchases</h3><table id="t-day-purchases"></table>
    </section>

    <section id="monthly">
        <h2>Monthly report</h2>
        <label>Month <input type="month" id="month" onchange="loadMonthly()" /></label>
        <table id="t-month"></table>
        <h3>Top items by value</h3><table id="t-month-value"></table>
        <h3>Top items by quantity</h3><table id="t-month-qty"></table>
        <h3>Daily summary</h3><table id="t-month-days"></table>
    </section>

    <section id="stock">
        <h2>Stock report</h2>
        <p>Rows at or under the item's minimum stock level are marked.</p>
        <table id="t-stock"></table>
    </section>

    <section id="expiring">
        <h2>Expiring items</h2>
        <table id="t-expiring"></table>
    </section>

    <script>
        // Calls a page method of this page and gives its answer; a {success, message} answer shows its message.
        async function api(method, args) {
            var r = await fetch('Main.aspx/' + method, { method: 'POST', headers: { 'Content-Type': 'application/json; charset=utf-8' }, body: JSON.stringify(args || {}) });
            var j = await r.json().catch(function () { return {}; });
            if (!r.ok) { note(j.Message || r.statusText); throw new Error(j.Message); }
            if (j.d && j.d.message !== undefined) note(j.d.message);
            return j.d;
        }
        function $(id) { return document.getElementById(id); }
        function note(text) { $('msg').textContent = text; }
        function esc(v) { return String(v == null ? '' : v).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;'); }
        function money(v) { return v == null ? '' : Number(v).toFixed(2); }
        function date(v) { var m = /Date\((-?\d+)\)/.exec(v); return m ? new Date(+m[1]).toISOString().slice(0, 10) : esc(v); }
        function today() { return new Date().toISOString().slice(0, 10); }
        function btn(text, call) { return '<button type="button" onclick="' + call + '">' + text + '</button>'; }
        // Fills a table: cols are [heading, function of a row giving the cell's HTML, optional function giving the row's class].
        function fill(id, rows, cols, rowClass) {
            $(id).innerHTML = '<tr>' + cols.map(function (c) { return '<th>' + c[0] + '</th>'; }).join('') + '</tr>' +
                (rows || []).map(function (r) {
                    return '<tr class="' + (rowClass ? rowClass(r) : '') + '">' + cols.map(function (c) { return '<td>' + c[1](r) + '</td>'; }).join('') + '</tr>';
                }).join('');
        }
        function field(name, show) { return [name, function (r) { return (show || esc)(r[name]); }]; }
        // A form is a block of named inputs; read gives its values, numbers as numbers and empty non-text values as null.
        function read(form) {
            var o = {};
            (form.querySelectorAll ? form : $(form)).querySelectorAll('[name]').forEach(function (e) {
                var v = e.type === 'checkbox' ? e.checked : e.value;
                if (e.type === 'number' || e.type === 'hidden' || e.tagName === 'SELECT') v = v === '' ? null : Number(v);
                if (v === '' && e.type !== 'text') v = null;
                o[e.name] = v;
            });
            return o;
        }
        function write(id, o) {
            $(id).querySelectorAll('[name]').forEach(function (e) { var v = o[e.name]; e.value = v == null ? '' : (/Date\(/.test(v) ? date(v) : v); });
        }
        function clear_(id) { $(id).querySelectorAll('[name]').forEach(function (e) { e.value = e.type === 'hidden' ? 0 : ''; }); }

        // Items, suppliers and customers: a table, and a form that adds (ID 0) or edits.
        var kinds = {
            item: { list: 'GetItems', one: 'GetItemById', save: 'SaveItem', del: 'DeleteItem', key: 'ItemID', idArg: 'id',
                cols: [field('ItemName'), field('Packing'), field('Company'), field('PurchaseRate', money), field('SellingRate', money), field('MRP', money), field('HSNCode'), field('MinStockLevel')] },
            supplier: { list: 'GetSuppliers', one: 'GetSupplierById', save: 'SaveSupplier', del: 'DeleteSupplier', key: 'SupplierID', idArg: 'Id',
                cols: [field('SupplierName'), field('Mobile'), field('Address'), field('GSTIN')] },
            customer: { list: 'GetCustomers', one: 'GetCustomerById', save: 'SaveCustomer', del: 'DeleteCustomer', key: 'CustomerID', idArg: 'id', delArg: 'customerId',
                cols: [field('CustomerName'), field('Mobile'), field('Address'), field('CurrentBalance', money)] }
        };
        async function load(kind) {
            var k = kinds[kind];
            fill('t-' + kind, await api(k.list), k.cols.concat([['', function (r) {
                return btn('Edit', "edit('" + kind + "'," + r[k.key] + ")") + btn('Delete', "del('" + kind + "'," + r[k.key] + ")");
            }]]));
        }
        async function edit(kind, id) {
            var a = {}; a[kinds[kind].idArg] = id;
            var o = await api(kinds[kind].one, a);
            write('f-' + kind, o);
            if (kind === 'item') $('item-stock').textContent = 'Current stock: ' + o.CurrentStock;
        }
        async function save(kind) {
            var a = {}; a[kind] = read('f-' + kind);
            if ((await api(kinds[kind].save, a)).success) { clear_('f-' + kind); load(kind); }
        }
        async function del(kind, id) {
            if (!confirm('Delete?')) return;
            var a = {}; a[kinds[kind].delArg || kinds[kind].idArg] = id;
            await api(kinds[kind].del, a);
            load(kind);
        }

        async function loadSettings() {
            var s = await api('GetShopSettings');
            write('f-settings', s);
            document.body.style.backgroundImage = s.ThemeImageURL ? 'url("' + s.ThemeImageURL.replace(/"/g, '%22') + '")' : '';
            return s;
        }
        async function saveSettings() { await api('SaveShopSettings', { settings: read('f-settings') }); loadSettings(); }

        async function loadExpenses() {
            fill('t-expense', await api('GetExpenses', { startDate: $('exp-from').value, endDate: $('exp-to').value }),
                [field('ExpenseDate', date), field('Category'), field('Amount', money), field('Description'),
                 ['', function (r) { return btn('Delete', 'delExpense(' + r.ExpenseID + ')'); }]]);
        }
        async function saveExpense() { if ((await api('SaveExpense', { expense: read('f-expense') })).success) loadExpenses(); }
        async function delExpense(id) { if (confirm('Delete?')) { await api('DeleteExpense', { expenseId: id }); loadExpenses(); } }

        // Purchase entry and billing: lines of an item each, with the total shown.
        var initial = { Items: [], Suppliers: [], Customers: [] };
        function options(list, key, text, blank) {
            return (blank ? '<option value="">' + blank + '</option>' : '') +
                list.map(function (x) { return '<option value="' + x[key] + '">' + esc(text(x)) + '</option>'; }).join('');
        }
        async function loadInitial() {
            initial = await api('GetInitialData');
            $('pur-supplier').innerHTML = options(initial.Suppliers, 'SupplierID', function (x) { return x.SupplierName; });
            $('bill-customer').innerHTML = options(initial.Customers, 'CustomerID', function (x) { return x.CustomerName; }, 'Walk-in customer');
            $('led-customer').innerHTML = options(initial.Customers, 'CustomerID', function (x) { return x.CustomerName; }, 'Choose');
        }
        function addLine(form) {
            var row = $(form + '-lines').insertRow();
            var item = '<select name="ItemID" onchange="pickItem(this)">' + options(initial.Items, 'ItemID', function (x) { return x.ItemName + ' ' + (x.Packing || ''); }, 'Choose') + '</select>';
            var number = function (name) { return '<input type="number" step="any" name="' + name + '" oninput="total(\'' + form + '\')" />'; };
            row.className = 'line';
            row.innerHTML = '<td>' + item + '</td>' + (form === 'pur' ? '<td><input name="BatchNo" /></td><td><input type="date" name="ExpiryDate" /></td>' : '') +
                '<td>' + number('Quantity') + '</td><td>' + number('Rate') + '</td><td class="amount"></td>' + (form === 'bill' ? '<td class="stock"></td>' : '');
        }
        function lines(form) { return Array.prototype.map.call($(form + '-lines').querySelectorAll('.line'), read); }
        function total(form) {
            var sum = 0;
            $(form + '-lines').querySelectorAll('.line').forEach(function (row) {
                var l = read(row), amount = (l.Quantity || 0) * (l.Rate || 0);
                row.querySelector('.amount').textContent = money(amount);
                sum += amount;
            });
            $(form + '-total').textContent = money(sum - (form === 'bill' ? Number($('bill-discount').value) : 0));
        }
        // A billed item's rate comes from its selling rate, and its stock is shown.
        async function pickItem(select) {
            var row = select.closest('tr');
            if (row.closest('table').id !== 'bill-lines' || !select.value) return;
            var item = await api('GetItemById', { id: Number(select.value) });
            row.querySelector('[name=Rate]').value = item.SellingRate;
            row.querySelector('.stock').textContent = item.CurrentStock;
            total('bill');
        }
        function resetLines(form) { $(form + '-lines').querySelectorAll('.line').forEach(function (r) { r.remove(); }); addLine(form); total(form); }
        async function savePurchase() {
            var r = await api('SavePurchase', { purchase: { SupplierID: Number($('pur-supplier').value), InvoiceNumber: $('pur-invoice').value, InvoiceDate: $('pur-date').value, Items: lines('pur') } });
            if (r.success) { $('pur-invoice').value = ''; resetLines('pur'); }
        }

        async function loadPurchases() {
            fill('t-purchases', await api('GetPurchaseHistory'), [field('ID'), field('TransactionDate', date), field('PartyName'), field('InvoiceNum'), field('Amount', money),
                ['', function (r) { return btn('Details', 'purchaseDetail(' + r.ID + ')') + btn('Delete', 'delPurchase(' + r.ID + ')'); }]]);
        }
        async function purchaseDetail(id) {
            var d = await api('GetPurchaseDetails', { purchaseId: id });
            $('pur-detail').innerHTML = '<h3>' + esc(d.SupplierName) + ', invoice ' + esc(d.InvoiceNumber) + ' of ' + date(d.InvoiceDate) + ': ' + money(d.TotalAmount) + '</h3><table id="t-pur-items"></table>';
            fill('t-pur-items', d.Items, [field('ItemName'), field('BatchNo'), field('ExpiryDate', date), field('Quantity'), field('Rate', money)]);
        }
        async function delPurchase(id) { if (confirm('Delete this purchase?')) { await api('DeletePurchase', { purchaseId: id }); $('pur-detail').innerHTML = ''; loadPurchases(); } }

        function pickCustomer() {
            var c = initial.Customers.filter(function (x) { return x.CustomerID == $('bill-customer').value; })[0] || { CustomerName: '', Mobile: '' };
            $('bill-name').value = c.CustomerName;
            $('bill-mobile').value = c.Mobile;
            $('bill-credit').checked = !!c.CustomerID;
        }
        async function saveSale() {
            var customer = $('bill-customer').value;
            var r = await api('SaveSale', { saleInput: {
                CustomerID: customer ? Number(customer) : null, IsCreditSale: $('bill-credit').checked, CustomerName: $('bill-name').value, CustomerMobile: $('bill-mobile').value,
                SaleDate: $('bill-date').value, Items: lines('bill').map(function (l) { return { ItemID: l.ItemID, Quantity: l.Quantity, Rate: l.Rate }; }),
                DiscountAmount: Number($('bill-discount').value) } });
            if (r.success) { resetLines('bill'); showInvoice(r.SaleData); }
        }
        // The invoice of a sale: the shop, the bill, its rows and totals and the payment QR code.
        async function showInvoice(sale) {
            var shop = await api('GetShopSettings');
            $('inv').innerHTML = '<h2>' + esc(shop.ShopName) + '</h2><p>' + esc(shop.Address) + '<br />Phone ' + esc(shop.Phone) + ' GSTIN ' + esc(shop.GSTIN) + '</p>' +
                '<p>Bill No. ' + sale.SaleID + ', ' + date(sale.SaleDate) + '<br />' + esc(sale.CustomerName) + ' ' + esc(sale.CustomerMobile) + '</p><table id="t-inv"></table>' +
                '<p>Sub total ' + money(sale.SubTotal) + '<br />Discount ' + money(sale.DiscountAmount) + '<br /><b>Grand total ' + money(sale.GrandTotal) + '</b></p>' +
                '<img alt="UPI payment QR code" src="' + sale.PaymentQRCodeBase64 + '" />';
            fill('t-inv', sale.Items, [field('ItemName'), field('Packing'), field('HSNCode'), field('Quantity'), field('Rate', money), field('Amount', money)]);
            location.hash = 'invoice';
        }

        async function loadSales() {
            fill('t-sales', await api('GetSalesHistory'), [field('ID'), field('TransactionDate', date), field('PartyName'), field('InvoiceNum'), field('Amount', money),
                ['', function (r) { return btn('Reprint', 'reprint(' + r.ID + ')') + btn('Delete', 'delSale(' + r.ID + ')'); }]]);
        }
        async function reprint(id) { showInvoice(await api('GetSaleDetailsForInvoice', { saleId: id })); }
        async function delSale(id) { if (confirm('Delete this sale?')) { await api('DeleteSale', { saleId: id }); loadSales(); } }

        async function loadLedger() {
            if (!$('led-customer').value) return;
            var l = await api('GetCustomerLedger', { customerId: Number($('led-customer').value) });
            $('led-details').textContent = l.Details.CustomerName + ', ' + l.Details.Mobile + ', ' + l.Details.Address + '. Balance: ' + money(l.Details.CurrentBalance);
            fill('t-ledger', l.Transactions, [field('TransactionDate', date), field('TransactionType'), field('Amount', money), field('Remarks')]);
        }
        async function savePayment() {
            var p = read('f-payment');
            p.customerId = Number($('led-customer').value);
            if ((await api('SaveCustomerPayment', p)).success) { clear_('f-payment'); loadLedger(); }
        }

        // Dashboard and reports.
        function figures(id, data, list) { fill(id, list, [['Figure', function (f) { return f[0]; }], ['Value', function (f) { return f[1](data[f[0]]); }]]); }
        async function loadDashboard() {
            var d = await api('GetDashboardData', { selectedDate: $('dash-date').value });
            figures('t-dash', d, [['TodaySales', money], ['TodayProfit', money], ['LowStockItems', esc], ['TotalProducts', esc], ['ExpiringItemsCount', esc]]);
            fill('t-weekly', d.WeeklySales, [field('Key'), field('Value', money)]);
            fill('t-top', d.TopProducts, [field('Key'), field('Value')]);
        }
        var historyCols = [field('ID'), field('TransactionDate', date), field('PartyName'), field('InvoiceNum'), field('Amount', money)];
        async function loadDaily() {
            var d = await api('GetDailyReportData', { reportDate: $('day-date').value });
            figures('t-day', d, [['TotalSales', money], ['TotalProfit', money]]);
            fill('t-day-sales', d.SalesTransactions, historyCols);
            fill('t-day-purchases', d.PurchaseTransactions, historyCols);
        }
        async function loadMonthly() {
            var m = await api('GetMonthlyReportData', { reportMonth: $('month').value });
            figures('t-month', m, [['TotalSales', money], ['TotalPurchases', money], ['TotalExpenses', money], ['GrossProfit', money], ['NetProfit', money]]);
            fill('t-month-value', m.TopSellingItemsByValue, [field('Key'), field('Value', money)]);
            fill('t-month-qty', m.TopSellingItemsByQuantity, [field('Key'), field('Value')]);
            fill('t-month-days', m.DailySummaries, [field('SummaryDate', date), field('TotalSales', money), field('TotalPurchases', money), field('TotalProfit', money)]);
        }
        var stockCols = [field('ItemName'), field('Packing'), field('Company'), field('BatchNo'), field('ExpiryDate', date), field('CurrentStock')];
        async function loadStock() {
            fill('t-stock', await api('GetStockReport'), stockCols, function (r) { return r.CurrentStock <= r.MinStockLevel ? 'low' : ''; });
        }
        async function loadExpiring() { fill('t-expiring', await api('GetExpiringItems'), stockCols); }

        // One section at a time, chosen by the address's #name; each loads its data when shown.
        var loaders = {
            settings: loadSettings, items: function () { load('item'); }, suppliers: function () { load('supplier'); },
            customers: function () { load('customer'); }, expenses: loadExpenses,
            purchase: function () { loadInitial().then(function () { resetLines('pur'); }); }, purchases: loadPurchases,
            billing: function () { loadInitial().then(function () { resetLines('bill'); pickCustomer(); }); }, sales: loadSales,
            ledger: function () { loadInitial().then(loadLedger); },
            dashboard: loadDashboard, daily: loadDaily, monthly: loadMonthly, stock: loadStock, expiring: loadExpiring
        };
        function go() {
            var name = location.hash.slice(1) || 'dashboard';
            document.querySelectorAll('body > section').forEach(function (s) { s.hidden = s.id !== name; });
            note('');
            if (loaders[name]) loaders[name]();
        }
        $('exp-from').value = today().slice(0, 8) + '01';
        $('exp-to').value = $('f-expense').querySelector('[name=ExpenseDate]').value = $('pur-date').value = $('bill-date').value = $('dash-date').value = $('day-date').value = today();
        $('month').value = today().slice(0, 7);
        window.onhashchange = go;
        loadSettings();
        go();
    </script>
</body>
</html>
