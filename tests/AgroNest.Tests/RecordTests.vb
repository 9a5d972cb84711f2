Imports System.Text.Json
Imports Xunit

' Main.aspx: shop settings, items, suppliers, customers and expenses, through its page methods.
Public Class RecordTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test runs with its own browser from
    ''' LoggedIn. The emptiness checks below rely on that.
    ''' </summary>
    Private ReadOnly b As Browser = Browser.LoggedIn()

    ''' <summary>
    ''' When nothing matches, FirstOrDefault gives a default JsonElement whose GetProperty throws,
    ''' so a missing record fails the test at the lookup.
    ''' </summary>
    Private Shared Function Find(list As JsonElement, field As String, value As String) As JsonElement
        Return list.EnumerateArray().FirstOrDefault(Function(x) x.GetProperty(field).GetString() = value)
    End Function

    ''' <summary>
    ''' The server's own message becomes the failure text, so a refused call shows why it was
    ''' refused.
    ''' </summary>
    Private Sub Ok(answer As JsonElement)
        Assert.True(answer.GetProperty("success").GetBoolean(), answer.GetProperty("message").GetString())
    End Sub

    <Fact>
    Public Sub ShopSettingsAreSavedAndChanged()
        Ok(b.Call("SaveShopSettings", "settings", New With {.ShopName = "Green Farm", .Address = "Main Road", .Phone = "98765", .Email = "shop@example.com", .GSTIN = "27ABC", .UPI_ID = "shop@upi", .ThemeImageURL = ""}))
        Dim s = b.Call("GetShopSettings")
        Assert.Equal("Green Farm", s.GetProperty("ShopName").GetString())
        Assert.Equal("shop@upi", s.GetProperty("UPI_ID").GetString())
        Assert.Equal("", s.GetProperty("ThemeImageURL").GetString())

        ' This save leaves out Phone, Email, GSTIN and the theme image, and Phone is then expected
        ' to be empty. A save therefore replaces every field rather than keeping the stored ones.
        Ok(b.Call("SaveShopSettings", "settings", New With {.ShopName = "Green Farm 2", .Address = "Main Road", .UPI_ID = "new@upi"}))
        s = b.Call("GetShopSettings")
        Assert.Equal("Green Farm 2", s.GetProperty("ShopName").GetString())
        Assert.Equal("new@upi", s.GetProperty("UPI_ID").GetString())
        Assert.Equal("", s.GetProperty("Phone").GetString())
    End Sub

    <Fact>
    Public Sub ItemsAreAddedEditedAndDeleted()
        ' ItemID 0 asks for a new item. MRP is typed Decimal? so that setting it to Nothing below
        ' sends null, where a plain Decimal would become 0.
        Dim item = New With {.ItemID = 0, .ItemName = "Urea", .Packing = "50 kg", .Company = "IFFCO", .PurchaseRate = 250.5D, .SellingRate = 280D, .MRP = CType(300D, Decimal?), .HSNCode = "3102", .MinStockLevel = 5}
        Ok(b.Call("SaveItem", "item", item))
        Dim id = Find(b.Call("GetItems"), "ItemName", "Urea").GetProperty("ItemID").GetInt32()
        ' The edit reuses the ID found in the list, so it changes the same record instead of
        ' adding a second one.
        item.ItemID = id : item.ItemName = "Urea Neem" : item.MRP = Nothing
        Ok(b.Call("SaveItem", "item", item))
        Dim listed = Find(b.Call("GetItems"), "ItemName", "Urea Neem")
        Assert.Equal(250.5D, listed.GetProperty("PurchaseRate").GetDecimal())
        Assert.Equal(JsonValueKind.Null, listed.GetProperty("MRP").ValueKind)

        Dim one = b.Call("GetItemById", "id", id)
        Assert.Equal("Urea Neem", one.GetProperty("ItemName").GetString())
        ' Nothing has been bought, so stock is still 0.
        Assert.Equal(0, one.GetProperty("CurrentStock").GetInt32())
        ' Another account gets null for this ID, so items are visible only to the account that
        ' saved them.
        Assert.Equal(JsonValueKind.Null, Browser.LoggedIn().Call("GetItemById", "id", id).ValueKind)

        Ok(b.Call("DeleteItem", "id", id))
        Assert.Empty(b.Call("GetItems").EnumerateArray())
    End Sub

    <Fact>
    Public Sub SuppliersAreAddedEditedAndDeletedUnlessUsed()
        Ok(b.Call("SaveSupplier", "supplier", New With {.SupplierID = 0, .SupplierName = "Agro Traders", .Mobile = "12345", .Address = "", .GSTIN = "27X"}))
        Dim id = Find(b.Call("GetSuppliers"), "SupplierName", "Agro Traders").GetProperty("SupplierID").GetInt32()
        Ok(b.Call("SaveSupplier", "supplier", New With {.SupplierID = id, .SupplierName = "Agro Traders Ltd", .Mobile = "555"}))
        Assert.Equal("555", b.Call("GetSupplierById", "Id", id).GetProperty("Mobile").GetString())
        Ok(b.Call("DeleteSupplier", "Id", id))
        Assert.Empty(b.Call("GetSuppliers").EnumerateArray())

        Dim used = Shop.Supplier(b, "Used Supplier")
        ' A purchase from this supplier is what keeps it from being deleted below.
        Shop.Purchase(b, used, Shop.Line(Shop.Item(b, "DAP"), "B1", Nothing, 10, 100D))
        Dim answer = b.Call("DeleteSupplier", "Id", used)
        Assert.False(answer.GetProperty("success").GetBoolean())
        Assert.Equal("Could not delete supplier. It is likely used in a purchase record.", answer.GetProperty("message").GetString())
    End Sub

    <Fact>
    Public Sub CustomersAreDeletedOnlyWithZeroBalance()
        Dim id = Shop.Customer(b, "Ramesh")
        Ok(b.Call("SaveCustomer", "customer", New With {.CustomerID = id, .CustomerName = "Ramesh Patil", .Mobile = "999", .Address = "Village"}))
        Dim c = b.Call("GetCustomerById", "id", id)
        Assert.Equal("Ramesh Patil", c.GetProperty("CustomerName").GetString())
        Assert.Equal(0D, c.GetProperty("CurrentBalance").GetDecimal())
        Ok(b.Call("DeleteCustomer", "customerId", id))
        Assert.Empty(b.Call("GetCustomers").EnumerateArray())

        Dim owing = Shop.Customer(b, "Suresh")
        ' A payment with no sale behind it leaves the balance at -50, and that negative balance is
        ' enough to block deletion.
        Ok(b.Call("SaveCustomerPayment", "customerId", owing, "amount", 50D, "paymentDate", "2026-12-01", "remarks", "advance"))
        Dim answer = b.Call("DeleteCustomer", "customerId", owing)
        Assert.Equal("Cannot delete customer. The account balance is not zero.", answer.GetProperty("message").GetString())
        Assert.Equal(-50D, Find(b.Call("GetCustomers"), "CustomerName", "Suresh").GetProperty("CurrentBalance").GetDecimal())
    End Sub

    <Fact>
    Public Sub ExpensesAreListedByDateAndDeletedByTheirOwner()
        Ok(b.Call("SaveExpense", "expense", New With {.ExpenseDate = "2026-11-10", .Category = "Rent", .Amount = 5000D, .Description = "November"}))
        Ok(b.Call("SaveExpense", "expense", New With {.ExpenseDate = "2026-11-20", .Category = "Power", .Amount = 800D, .Description = ""}))
        ' The range takes in only the first expense, because the second falls after its end.
        Dim listed = b.Call("GetExpenses", "startDate", "2026-11-01", "endDate", "2026-11-15")
        Dim rent = Assert.Single(listed.EnumerateArray())
        Assert.Equal("Rent", rent.GetProperty("Category").GetString())
        Assert.Equal(5000D, rent.GetProperty("Amount").GetDecimal())

        Dim id = rent.GetProperty("ExpenseID").GetInt32()
        ' Another account's delete is refused with the not-found message, and the expense is still
        ' listed afterwards. Only its owner can remove it.
        Dim other = Browser.LoggedIn().Call("DeleteExpense", "expenseId", id)
        Assert.Equal("Expense not found or you do not have permission to delete it.", other.GetProperty("message").GetString())
        Assert.Single(b.Call("GetExpenses", "startDate", "2026-11-01", "endDate", "2026-11-15").EnumerateArray())
        Ok(b.Call("DeleteExpense", "expenseId", id))
        Assert.Empty(b.Call("GetExpenses", "startDate", "2026-11-01", "endDate", "2026-11-15").EnumerateArray())
    End Sub
End Class
