Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

' A browser of the running site: keeps its cookies, follows redirects, posts Web Forms back and calls Main.aspx's page methods.
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("AGRONEST_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly client As HttpClient

    ' A browser of the site at BaseUrl, or at another address of the same site.
    Public Sub New(Optional address As String = Nothing)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(If(address, BaseUrl))}
    End Sub

    Public Property Html As String
    Public Property Url As String

    Public Function [Get](path As String) As Browser
        Return Take(client.GetAsync(path).Result)
    End Function

    ' Posts the form of the page last read back to the same page, as a press of the named button.
    Public Function Post(path As String, button As String, ParamArray fields() As String) As Browser
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        If button.StartsWith("$") Then form("__EVENTTARGET") = button.Substring(1) Else form(button) = "x"
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Take(client.PostAsync(path, New FormUrlEncodedContent(form)).Result)
    End Function

    ' The text of the element with this id, as the page shows it.
    Public Function Text(id As String) As String
        Dim m = Regex.Match(Html, "<span id=""" & id & """[^>]*>(.*?)</span>", RegexOptions.Singleline)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ' Calls a page method of Main.aspx as the page's script does, with its parameters as name, value, ...,
    ' and gives back its "d".
    Public Function [Call](method As String, ParamArray args() As Object) As JsonElement
        Dim named As New Dictionary(Of String, Object)
        For i = 0 To args.Length - 1 Step 2
            named(CStr(args(i))) = args(i + 1)
        Next
        Dim body As New StringContent(JsonSerializer.Serialize(named), Encoding.UTF8, "application/json")
        Dim response = client.PostAsync("Main.aspx/" & method, body).Result
        Dim json = response.Content.ReadAsStringAsync().Result
        If Not response.IsSuccessStatusCode Then Throw New Exception($"{method}: {CInt(response.StatusCode)} {json}")
        Return JsonDocument.Parse(json).RootElement.GetProperty("d")
    End Function

    ' Registers a new user with a name of its own and logs in as that user.
    Public Shared Function LoggedIn(Optional ByRef name As String = Nothing) As Browser
        name = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim b = New Browser().Get("Login.aspx")
        b.Post("Login.aspx", "btnRegister", "txtNewFullName", "Test User", "txtNewUsername", name, "txtNewEmail", name & "@example.com", "txtNewPassword", "pass-" & name)
        b.Post("Login.aspx", "btnLogin", "txtUsername", name, "txtPassword", "pass-" & name)
        Return b
    End Function

    Private Function Take(response As HttpResponseMessage) As Browser
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function
End Class

' Records that the tests of Main.aspx build on, made through its page methods; each gives the new record's ID.
Public Module Shop
    Private Function Saved(answer As JsonElement) As JsonElement
        If Not answer.GetProperty("success").GetBoolean() Then Throw New Exception(answer.GetProperty("message").GetString())
        Return answer
    End Function

    Private Function LastId(list As JsonElement, field As String) As Integer
        Return list.EnumerateArray().Max(Function(x) x.GetProperty(field).GetInt32())
    End Function

    Public Function Item(b As Browser, name As String, Optional purchaseRate As Decimal = 100D, Optional sellingRate As Decimal = 120D, Optional minStock As Integer = 0) As Integer
        Saved(b.Call("SaveItem", "item", New With {.ItemID = 0, .ItemName = name, .Packing = "1 kg", .Company = "Agro Co", .PurchaseRate = purchaseRate, .SellingRate = sellingRate, .HSNCode = "3102", .MinStockLevel = minStock}))
        Return LastId(b.Call("GetItems"), "ItemID")
    End Function

    Public Function Supplier(b As Browser, name As String) As Integer
        Saved(b.Call("SaveSupplier", "supplier", New With {.SupplierID = 0, .SupplierName = name}))
        Return LastId(b.Call("GetSuppliers"), "SupplierID")
    End Function

    Public Function Customer(b As Browser, name As String) As Integer
        Saved(b.Call("SaveCustomer", "customer", New With {.CustomerID = 0, .CustomerName = name, .Mobile = "98000"}))
        Return LastId(b.Call("GetCustomers"), "CustomerID")
    End Function

    Public Function Line(itemId As Integer, batch As String, expiry As String, quantity As Integer, rate As Decimal) As Object
        Return New With {.ItemID = itemId, .BatchNo = batch, .ExpiryDate = expiry, .Quantity = quantity, .Rate = rate}
    End Function

    ' A purchase dated today; gives the page method's answer.
    Public Function Purchase(b As Browser, supplierId As Integer, ParamArray lines() As Object) As JsonElement
        Return b.Call("SavePurchase", "purchase", New With {.SupplierID = supplierId, .InvoiceNumber = "INV-1", .InvoiceDate = Today, .Items = lines})
    End Function

    ' A sale of one item today, on the customer's credit when one is named; gives the page method's answer.
    Public Function Sale(b As Browser, itemId As Integer, quantity As Integer, rate As Decimal, discount As Decimal, Optional customerId As Integer? = Nothing) As JsonElement
        Dim items = {New With {.ItemID = itemId, .Quantity = quantity, .Rate = rate}}
        Return b.Call("SaveSale", "saleInput", New With {.CustomerID = customerId, .IsCreditSale = customerId.HasValue, .CustomerName = "Walk-in", .CustomerMobile = "", .SaleDate = Today, .Items = items, .DiscountAmount = discount})
    End Function

    Public Function InDays(days As Integer) As String
        Return DateTime.Now.AddDays(days).ToString("yyyy-MM-dd")
    End Function

    Public ReadOnly Property Today As String
        Get
            Return DateTime.Now.ToString("yyyy-MM-dd")
        End Get
    End Property
End Module
