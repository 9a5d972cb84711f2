Imports System.Text.Json
Imports Xunit

' Main.aspx: purchases with stock by batch, billing with its invoice and QR code, sales history and the
' customer ledger, through its page methods.
Public Class TradeTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test runs as a freshly registered user,
    ''' with its own supplier, item and purchase made by the constructor.
    ''' </summary>
    Private ReadOnly b As Browser = Browser.LoggedIn()
    Private ReadOnly supplier As Integer
    Private ReadOnly item As Integer

    ' Each test starts with one item bought in two batches: 10 expiring in a year (B-LATE), 10 in 30 days (B-SOON).
    Public Sub New()
        ' Shop.Supplier and Shop.Item return the highest ID in the user's list, taken to be the
        ' record just saved.
        supplier = Shop.Supplier(b, "Krishi Traders")
        item = Shop.Item(b, "Seeds", 80D, 100D)
        ' Both lines are at rate 80, so the purchase is 10 × 80 + 10 × 80 = 1600 for 20 units, the
        ' figures the purchase test checks.
        Shop.Purchase(b, supplier, Shop.Line(item, "B-LATE", Shop.InDays(365), 10, 80D), Shop.Line(item, "B-SOON", Shop.InDays(30), 10, 80D))
    End Sub

    ''' <summary>
    ''' Maps batch number to current stock. ToDictionary throws if a batch number repeats. The sale
    ''' test expects a sold-out batch to be missing from the report, not listed with 0.
    ''' </summary>
    Private Function Stock() As Dictionary(Of String, Integer)
        Return b.Call("GetStockReport").EnumerateArray().ToDictionary(Function(r) r.GetProperty("BatchNo").GetString(), Function(r) r.GetProperty("CurrentStock").GetInt32())
    End Function

    ''' <summary>
    ''' The history is turned into an array so that tests can count rows, index into them and read
    ''' them again.
    ''' </summary>
    Private Function Purchases() As JsonElement()
        Return b.Call("GetPurchaseHistory").EnumerateArray().ToArray()
    End Function

    <Fact>
    Public Sub PurchaseAddsStockByBatch()
        ' 20 is the sum of the two batches of 10.
        Assert.Equal(20, b.Call("GetItemById", "id", item).GetProperty("CurrentStock").GetInt32())
        Dim listed = Assert.Single(Purchases())
        Assert.Equal(1600D, listed.GetProperty("Amount").GetDecimal())
        Dim detail = b.Call("GetPurchaseDetails", "purchaseId", listed.GetProperty("ID").GetInt32())
        Assert.Equal("Krishi Traders", detail.GetProperty("SupplierName").GetString())
        Assert.Equal(1600D, detail.GetProperty("TotalAmount").GetDecimal())
        Assert.Equal({"B-LATE", "B-SOON"}, detail.GetProperty("Items").EnumerateArray().Select(Function(i) i.GetProperty("BatchNo").GetString()).OrderBy(Function(x) x))

        ' An unknown supplier must be refused. The checks after it confirm that no purchase row
        ' was added and no stock changed. The expiry may be Nothing.
        Dim refused = Shop.Purchase(b, 999999, Shop.Line(item, "B-X", Nothing, 5, 1D))
        Assert.Equal("Error: Supplier ID 999999 not found.", refused.GetProperty("message").GetString())
        Assert.Single(Purchases())
        Assert.Equal(20, b.Call("GetItemById", "id", item).GetProperty("CurrentStock").GetInt32())
    End Sub

    <Fact>
    Public Sub SaleTakesEarliestExpiryFirstAndMakesInvoice()
        ' 15 at 100 gives a subtotal of 1500, and a discount of 50 leaves 1450. Taking the
        ' earliest expiry first, all 10 of B-SOON go before 5 of B-LATE, so only B-LATE is left,
        ' with 5.
        Dim answer = Shop.Sale(b, item, 15, 100D, 50D)
        Dim sale = answer.GetProperty("SaleData")
        Assert.Equal(1500D, sale.GetProperty("SubTotal").GetDecimal())
        Assert.Equal(50D, sale.GetProperty("DiscountAmount").GetDecimal())
        Assert.Equal(1450D, sale.GetProperty("GrandTotal").GetDecimal())
        Dim qr = sale.GetProperty("PaymentQRCodeBase64").GetString()
        Assert.StartsWith("data:image/png;base64,", qr)
        ' Substring(22) skips the 22-character "data:image/png;base64," prefix, so only the
        ' payload is decoded and its first four bytes are compared.
        Assert.Equal({&H89, &H50, &H4E, &H47}, Convert.FromBase64String(qr.Substring(22)).Take(4).Select(Function(x) CInt(x)))
        Assert.Equal(New Dictionary(Of String, Integer) From {{"B-LATE", 5}}, Stock())

        ' Only 5 units remain, so a sale of 6 must be refused.
        Dim refused = Shop.Sale(b, item, 6, 100D, 0D)
        Assert.StartsWith($"Error: Not enough stock for item ID {item}", refused.GetProperty("message").GetString())
        ' The same item on two lines of one bill is refused when the lines together need more than the stock.
        Dim lines = {New With {.ItemID = item, .Quantity = 5, .Rate = 100D}, New With {.ItemID = item, .Quantity = 1, .Rate = 100D}}
        ' The bill is built by hand because Shop.Sale sends only one line. With no CustomerID or
        ' IsCreditSale it is a walk-in sale. Each line fits the stock of 5 on its own, but the two
        ' together need 6.
        refused = b.Call("SaveSale", "saleInput", New With {.CustomerName = "Walk-in", .SaleDate = Shop.Today, .Items = lines, .DiscountAmount = 0D})
        Assert.StartsWith($"Error: Not enough stock for item ID {item}", refused.GetProperty("message").GetString())
        ' Neither refused bill may change stock or add to history, so the first sale stays the
        ' only one.
        Assert.Equal(5, Stock()("B-LATE"))
        Assert.Single(b.Call("GetSalesHistory").EnumerateArray())
    End Sub

    <Fact>
    Public Sub CreditSaleAndPaymentMoveTheLedger()
        Dim customer = Shop.Customer(b, "Mahesh")
        ' A credit sale of 2 at 100 charges 200 to the balance, and the payment of 75 then leaves
        ' 125.
        Dim saleId = Shop.Sale(b, item, 2, 100D, 0D, customer).GetProperty("SaleData").GetProperty("SaleID").GetInt32()
        Assert.Equal(200D, b.Call("GetCustomerById", "id", customer).GetProperty("CurrentBalance").GetDecimal())
        b.Call("SaveCustomerPayment", "customerId", customer, "amount", 75D, "paymentDate", Shop.Today, "remarks", "cash")

        Dim ledger = b.Call("GetCustomerLedger", "customerId", customer)
        Assert.Equal(125D, ledger.GetProperty("Details").GetProperty("CurrentBalance").GetDecimal())
        Dim rows = ledger.GetProperty("Transactions").EnumerateArray().ToArray()
        ' One ledger row is for the sale and one for the payment.
        Assert.Equal(2, rows.Length)
        Dim sold = rows.Single(Function(r) r.GetProperty("TransactionType").GetString() = "Sale")
        Assert.Equal($"Bill No. {saleId}", sold.GetProperty("Remarks").GetString())
        Assert.Equal(200D, sold.GetProperty("Amount").GetDecimal())
        Assert.Equal(75D, rows.Single(Function(r) r.GetProperty("TransactionType").GetString() = "Payment").GetProperty("Amount").GetDecimal())

        ' Deleting the credit sale takes its charge off the customer's balance and ledger.
        Assert.True(b.Call("DeleteSale", "saleId", saleId).GetProperty("success").GetBoolean())
        ledger = b.Call("GetCustomerLedger", "customerId", customer)
        ' With the 200 charge removed, only the 75 payment is left, so the balance becomes 0 − 75
        ' = −75.
        Assert.Equal(-75D, ledger.GetProperty("Details").GetProperty("CurrentBalance").GetDecimal())
        Assert.Equal("Payment", Assert.Single(ledger.GetProperty("Transactions").EnumerateArray()).GetProperty("TransactionType").GetString())
    End Sub

    <Fact>
    Public Sub SalesHistoryReprintsAndDeletes()
        ' 15 at 100 with no discount, so the reprinted invoice row shows quantity 15 and amount
        ' 1500.
        Dim saleId = Shop.Sale(b, item, 15, 100D, 0D).GetProperty("SaleData").GetProperty("SaleID").GetInt32()
        Assert.Equal(saleId, Assert.Single(b.Call("GetSalesHistory").EnumerateArray()).GetProperty("ID").GetInt32())
        Dim invoice = b.Call("GetSaleDetailsForInvoice", "saleId", saleId)
        Dim row = Assert.Single(invoice.GetProperty("Items").EnumerateArray())
        Assert.Equal(15, row.GetProperty("Quantity").GetInt32())
        Assert.Equal(1500D, row.GetProperty("Amount").GetDecimal())
        Assert.StartsWith("data:image/png;base64,", invoice.GetProperty("PaymentQRCodeBase64").GetString())

        ' A second, newly registered user tries to delete first. That attempt must be refused and
        ' must leave the sale for its owner to delete.
        Dim stranger = Browser.LoggedIn().Call("DeleteSale", "saleId", saleId)
        Assert.Equal("You do not have permission to delete this sale.", stranger.GetProperty("message").GetString())
        Assert.True(b.Call("DeleteSale", "saleId", saleId).GetProperty("success").GetBoolean())
        Assert.Empty(b.Call("GetSalesHistory").EnumerateArray())
    End Sub

    <Fact>
    Public Sub PurchaseIsDeletedOnlyBeforeItsItemsAreSold()
        ' The constructor's purchase is the only one, so index 0 is it. Deleting it takes back all
        ' 20 units, leaving stock at 0.
        Dim first = Purchases()(0).GetProperty("ID").GetInt32()
        Assert.True(b.Call("DeletePurchase", "purchaseId", first).GetProperty("success").GetBoolean())
        Assert.Equal(0, b.Call("GetItemById", "id", item).GetProperty("CurrentStock").GetInt32())
        Assert.Empty(Purchases())

        ' A fresh purchase is needed because the first was deleted. Selling 1 of its 10 units then
        ' makes it impossible to delete.
        Shop.Purchase(b, supplier, Shop.Line(item, "B-NEW", Nothing, 10, 80D))
        Shop.Sale(b, item, 1, 100D, 0D)
        Dim answer = b.Call("DeletePurchase", "purchaseId", Purchases()(0).GetProperty("ID").GetInt32())
        Assert.Equal("Cannot delete purchase. Some items from this purchase have already been sold.", answer.GetProperty("message").GetString())
    End Sub
End Class
