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
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <h1>AgroNest <asp:LinkButton ID="btnLogout" runat="server" OnClick="btnLogout_Click">Logout</asp:LinkButton></h1>
    </form>
    <nav>
        <a href="#settings">Shop settings</a><a href="#items">Items</a><a href="#suppliers">Suppliers</a><a href="#customers">Customers</a><a href="#expenses">Expenses</a>
    </nav>
    <p id="msg"></p>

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
        function read(id) {
            var o = {};
            $(id).querySelectorAll('[name]').forEach(function (e) {
                var v = e.type === 'checkbox' ? e.checked : e.value;
                if (e.type === 'number' || e.type === 'hidden') v = v === '' ? null : Number(v);
                if (v === '' && e.type !== 'text' && e.tagName !== 'SELECT') v = null;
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

        // One section at a time, chosen by the address's #name; each loads its data when shown.
        var loaders = {
            settings: loadSettings, items: function () { load('item'); }, suppliers: function () { load('supplier'); },
            customers: function () { load('customer'); }, expenses: loadExpenses
        };
        function go() {
            var name = location.hash.slice(1) || 'settings';
            document.querySelectorAll('body > section').forEach(function (s) { s.hidden = s.id !== name; });
            note('');
            if (loaders[name]) loaders[name]();
        }
        $('exp-from').value = today().slice(0, 8) + '01';
        $('exp-to').value = $('f-expense').querySelector('[name=ExpenseDate]').value = today();
        window.onhashchange = go;
        loadSettings();
        go();
    </script>
</body>
</html>
