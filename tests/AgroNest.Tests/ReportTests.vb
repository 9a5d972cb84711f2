Imports System.Text.Json
Imports Xunit

' Main.aspx: the dashboard and the daily, monthly, stock and expiring-items reports, through its page methods.
Public Class ReportTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the setup below runs again for every test with
    ''' a fresh browser from LoggedIn. Every total starts from that setup alone.
    ''' </summary>
    Private ReadOnly b As Browser = Browser.LoggedIn()

    ' Each test starts with one item (minimum stock 20) bought today in two batches of 10 at 80, one expiring in
    ' 30 days and one in a year; 4 of it sold today at 100 less 10 discount (profit 80); an expense of 50 today.
    Public Sub New()
        Dim item = Shop.Item(b, "Neem Oil", 80D, 100D, 20)
        Shop.Purchase(b, Shop.Supplier(b, "Bharat Agro"), Shop.Line(item, "SOON", Shop.InDays(30), 10, 80D), Shop.Line(item, "LATE", Shop.InDays(365), 10, 80D))
        Shop.Sale(b, item, 4, 100D, 10D)
        b.Call("SaveExpense", "expense", New With {.ExpenseDate = Shop.Today, .Category = "Tea", .Amount = 50D, .Description = ""})
    End Sub

    Private Shared Function Value(data As JsonElement, name As String) As Decimal
        Return data.GetProperty(name).GetDecimal()
    End Function

    <Fact>
    Public Sub DashboardShowsToday()
        ' Sales of 390 are 4 × 100 less the 10 discount, and profit of 80 is 4 × (100 − 80). Stock
        ' of 16 is under the minimum of 20, giving one low-stock item, and only the 30-day batch
        ' counts as expiring.
        Dim d = b.Call("GetDashboardData", "selectedDate", Shop.Today)
        Assert.Equal(390D, Value(d, "TodaySales"))
        Assert.Equal(80D, Value(d, "TodayProfit"))
        Assert.Equal(1D, Value(d, "TotalProducts"))
        Assert.Equal(1D, Value(d, "LowStockItems"))
        Assert.Equal(1D, Value(d, "ExpiringItemsCount"))
        Assert.Equal(390D, Assert.Single(d.GetProperty("WeeklySales").EnumerateArray()).GetProperty("Value").GetDecimal())
        Dim top = Assert.Single(d.GetProperty("TopProducts").EnumerateArray())
        Assert.Equal("Neem Oil", top.GetProperty("Key").GetString())
        Assert.Equal(4, top.GetProperty("Value").GetInt32())
    End Sub

    <Fact>
    Public Sub DailyReportShowsOneDay()
        Dim d = b.Call("GetDailyReportData", "reportDate", Shop.Today)
        Assert.Equal(390D, Value(d, "TotalSales"))
        Assert.Equal(80D, Value(d, "TotalProfit"))
        Assert.Equal(390D, Assert.Single(d.GetProperty("SalesTransactions").EnumerateArray()).GetProperty("Amount").GetDecimal())
        Assert.Equal("Bharat Agro", Assert.Single(d.GetProperty("PurchaseTransactions").EnumerateArray()).GetProperty("PartyName").GetString())

        ' Forty days back lies before all of the setup's records, so every total is zero and both
        ' lists are empty.
        Dim other = b.Call("GetDailyReportData", "reportDate", Shop.InDays(-40))
        Assert.Equal(0D, Value(other, "TotalSales"))
        Assert.Equal(0D, Value(other, "TotalProfit"))
        Assert.Empty(other.GetProperty("SalesTransactions").EnumerateArray())
        Assert.Empty(other.GetProperty("PurchaseTransactions").EnumerateArray())
    End Sub

    <Fact>
    Public Sub MonthlyReportSumsTheMonth()
        ' The first seven characters of Shop.Today are passed as the month.
        Dim m = b.Call("GetMonthlyReportData", "reportMonth", Shop.Today.Substring(0, 7))
        Assert.Equal(390D, Value(m, "TotalSales"))
        ' Purchases of 1600 are the two batches, 2 × 10 × 80. Net profit of 30 is the gross 80
        ' less the expense of 50.
        Assert.Equal(1600D, Value(m, "TotalPurchases"))
        Assert.Equal(50D, Value(m, "TotalExpenses"))
        Assert.Equal(80D, Value(m, "GrossProfit"))
        Assert.Equal(30D, Value(m, "NetProfit"))
        ' By value, the item counts 4 × 100 = 400, before the discount, while total sales above
        ' are 390 after it.
        Assert.Equal(400D, Assert.Single(m.GetProperty("TopSellingItemsByValue").EnumerateArray()).GetProperty("Value").GetDecimal())
        Assert.Equal(4, Assert.Single(m.GetProperty("TopSellingItemsByQuantity").EnumerateArray()).GetProperty("Value").GetInt32())
        Dim day = Assert.Single(m.GetProperty("DailySummaries").EnumerateArray())
        Assert.Equal(390D, Value(day, "TotalSales"))
        Assert.Equal(1600D, Value(day, "TotalPurchases"))
        Assert.Equal(80D, Value(day, "TotalProfit"))
    End Sub

    <Fact>
    Public Sub StockAndExpiringItemsByBatch()
        Dim stock = b.Call("GetStockReport").EnumerateArray().ToDictionary(Function(r) r.GetProperty("BatchNo").GetString(), Function(r) r.GetProperty("CurrentStock").GetInt32())
        ' SOON holds 6 = 10 − 4, so the sale came out of SOON, the first-expiring and first-listed
        ' batch, and LATE keeps all 10.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"SOON", 6}, {"LATE", 10}}, stock)
        ' Only SOON, expiring in 30 days, is listed; LATE, a year away, is not.
        Assert.Equal("SOON", Assert.Single(b.Call("GetExpiringItems").EnumerateArray()).GetProperty("BatchNo").GetString())
    End Sub
End Class
