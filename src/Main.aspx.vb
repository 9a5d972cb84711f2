Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Data.Common
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Text
Imports QRCoder
''' <summary>
''' Page class that serves the whole app: Page_Load only guards the page with a login check, while
''' every Shared WebMethod below is called directly from client script, runs without a page instance
''' and reads the signed-in user from session through CurrentUserID. Each method opens its own
''' SqlConnection. Most queries are scoped to that user's rows by a UserID filter or a join on the
''' owning table.
''' </summary>
Public Class Main
    Inherits System.Web.UI.Page

    ' Get the connection string from the config file
    Private Shared ReadOnly ConString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString
    ''' <summary>
    ''' Session-backed user id that every web method reads to scope its queries. Page methods do not
    ''' run Page_Load, so this getter is the only session check they get; when it throws, the method
    ''' fails unless the call sits inside that method's Try.
    ''' </summary>
    Private Shared ReadOnly Property CurrentUserID As Integer
        Get
            ' All three checks are needed: calls outside a request have no HttpContext, a session
            ' can be missing, and a live session may never have had UserID set. Any of these ends
            ' the call with a plain Exception.
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing OrElse HttpContext.Current.Session("UserID") Is Nothing Then
                Throw New Exception("Session has expired or is invalid. Please log in again.")
            End If
            ' Convert.ToInt32 accepts the stored value whether it was saved as an Integer or as a
            ' numeric string; a non-numeric value would throw here.
            Return Convert.ToInt32(HttpContext.Current.Session("UserID"))
        End Get
    End Property

    ' --- Page Structure & Logout ---
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing flag and an explicit False are both treated as logged out; CBool would throw
        ' if the flag held a value that cannot convert to Boolean.
        If (Session("IsLoggedIn") Is Nothing OrElse CBool(Session("IsLoggedIn")) = False) Then
            ' Response.Redirect with a single argument ends the response, so no further page
            ' processing runs for a user who is not logged in.
            Response.Redirect("Login.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Logout tears down both kinds of login state: the server session that holds IsLoggedIn and
    ''' UserID, and the forms-authentication cookie.
    ''' </summary>
    Protected Sub btnLogout_Click(sender As Object, e As EventArgs)
        ' Clear empties the session right away for the rest of this request, while Abandon only
        ' takes full effect once the request ends, so both are called.
        Session.Clear()
        Session.Abandon()
        ' SignOut removes the forms-authentication ticket; without it the cookie would outlive the
        ' abandoned session.
        FormsAuthentication.SignOut()
        Response.Redirect("Login.aspx")
    End Sub

    ''' <summary>
    ''' Turns "no value" into DBNull.Value so the database receives NULL rather than an empty string
    ''' or a missing parameter. A Nothing reference and a Nullable with no value (boxed to Nothing)
    ''' both give DBNull, and for strings "" does too. For example, an MRP of Nothing on an item
    ''' becomes NULL, while an MRP of 0 is sent as 0.
    ''' </summary>
    Private Shared Function GetValueOrDBNull(Of T)(ByVal value As T) As Object
        If value Is Nothing OrElse (GetType(T) Is GetType(String) AndAlso String.IsNullOrEmpty(Convert.ToString(value))) Then
            Return DBNull.Value
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' Records a sale end to end: checks stock, writes the Sales row, posts credit sales to the
    ''' customer ledger, takes quantities from batches with the earliest expiry first, writes one
    ''' SaleItems row per batch used, and builds the invoice with a payment QR code. All writes
    ''' share one transaction, so any failure leaves the database unchanged and returns success =
    ''' False.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveSale(ByVal saleInput As SaleInput) As Object
        ' The user id is read before the transaction starts, so an expired session throws out of
        ' the method itself instead of being returned as a failure object.
        Dim userId As Integer = CurrentUserID

        Using connection As New SqlConnection(ConString)
            connection.Open()

            ' --- Fetch Shop Details for the QR Code ---
            Dim shopUpiId As String = "your-default-upi-id@okbank"
            ' Fallback values used in the payment QR code when the user has no ShopSettings row or
            ' the columns are NULL.
            Dim shopName As String = "AgroNest"

            ' The shop settings are read on the open connection before the transaction begins, so
            ' this read is not part of the rollback scope.
            Using command As New SqlCommand("SELECT UPI_ID, ShopName FROM ShopSettings WHERE UserID = @UserID", connection)
                command.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    ' Only the first row is used; if none exists, both fallbacks above stay in
                    ' place.
                    If reader.Read() Then
                        If Not reader.IsDBNull(0) Then shopUpiId = reader.GetString(0)
                        If Not reader.IsDBNull(1) Then shopName = reader.GetString(1)
                    End If
                End Using
            End Using

            ' --- Start Transaction for Database Integrity ---
            Using transaction As SqlTransaction = connection.BeginTransaction()
                ' From here every command is enlisted in the transaction. SqlCommand requires this
                ' once a transaction is open on the connection, which is why each command below is
                ' built with the transaction argument.
                Try
                    ' 1. Validate stock for all items first
                    For Each item In saleInput.Items
                        Dim currentStock As Integer
                        ' Sums every batch of the item, including batches with zero stock, and the
                        ' join on Items limits the check to items of this user. ISNULL makes an
                        ' unknown or foreign item report 0 available, so any positive quantity for
                        ' it fails.
                        Using stockCommand As New SqlCommand("SELECT ISNULL(SUM(s.CurrentStock), 0) FROM Stock s JOIN Items i ON s.ItemID = i.ItemID WHERE s.ItemID = @Id AND i.UserID = @UserID", connection, transaction)
                            stockCommand.Parameters.AddWithValue("@Id", item.ItemID)
                            stockCommand.Parameters.AddWithValue("@UserID", userId)
                            currentStock = Convert.ToInt32(stockCommand.ExecuteScalar())
                        End Using
                        ' Example: batches holding 4 and 3 give currentStock 7; a line asking for
                        ' 8 throws here and the Catch rolls back, before any sale row has been
                        ' written.
                        If item.Quantity > currentStock Then
                            Throw New Exception($"Not enough stock for item ID {item.ItemID}. Available: {currentStock}, Required: {item.Quantity}")
                        End If
                    Next

                    ' --- Calculate Totals ---
                    Dim subTotal As Decimal = saleInput.Items.Sum(Function(i) CDec(i.Quantity) * i.Rate)
                    ' Totals are computed on the server from the submitted quantities and rates.
                    ' Example: lines of 2 × 50 and 3 × 10 give subTotal 130; a discount of 10
                    ' gives grandTotal 120. Nothing stops the discount from exceeding the
                    ' subtotal, in which case grandTotal is negative.
                    Dim grandTotal As Decimal = subTotal - saleInput.DiscountAmount

                    ' 2. Create a parent record in the Sales table
                    Dim saleQuery As String = "INSERT INTO Sales (CustomerName, CustomerMobile, SaleDate, SubTotal, DiscountAmount, GrandTotal, UserID) OUTPUT INSERTED.SaleID VALUES (@Name, @Mobile, @Date, @SubTotal, @Discount, @GrandTotal, @UserID);"
                    Dim newSaleID As Integer
                    ' OUTPUT INSERTED.SaleID returns the identity of the new row in the same round
                    ' trip, so ExecuteScalar yields the id that the ledger and SaleItems rows
                    ' below link to.
                    Using saleCommand As New SqlCommand(saleQuery, connection, transaction)
                        saleCommand.Parameters.AddWithValue("@Name", saleInput.CustomerName)
                        ' An empty or missing mobile number is stored as NULL; the customer name
                        ' is passed as given.
                        saleCommand.Parameters.AddWithValue("@Mobile", GetValueOrDBNull(saleInput.CustomerMobile))
                        saleCommand.Parameters.AddWithValue("@Date", saleInput.SaleDate)
                        saleCommand.Parameters.AddWithValue("@SubTotal", subTotal)
                        saleCommand.Parameters.AddWithValue("@Discount", saleInput.DiscountAmount)
                        saleCommand.Parameters.AddWithValue("@GrandTotal", grandTotal)
                        saleCommand.Parameters.AddWithValue("@UserID", userId)
                        ' newSaleID is also the bill number shown in the ledger remarks and in the
                        ' QR code note.
                        newSaleID = Convert.ToInt32(saleCommand.ExecuteScalar())
                    End Using


                    ' Handle Credit Sale to Customer's Ledger
                    If saleInput.IsCreditSale AndAlso saleInput.CustomerID.HasValue Then
                        ' 1. Update customer's balance
                        Using balanceCommand As New SqlCommand("UPDATE Customers SET CurrentBalance = CurrentBalance + @Amount WHERE CustomerID = @CustID AND UserID = @UserID", connection, transaction)
                            ' A credit sale is posted only when IsCreditSale is set and a
                            ' CustomerID is supplied; a credit flag without an id records an
                            ' ordinary sale. The full grand total, after discount, is added to the
                            ' customer's running balance.
                            balanceCommand.Parameters.AddWithValue("@Amount", grandTotal)
                            balanceCommand.Parameters.AddWithValue("@CustID", saleInput.CustomerID.Value)
                            balanceCommand.Parameters.AddWithValue("@UserID", userId)
                            ' Zero rows updated means the id does not exist or belongs to another
                            ' user. Throwing here rolls back the Sales row that was already
                            ' inserted.
                            If balanceCommand.ExecuteNonQuery() = 0 Then
                                Throw New Exception("Customer not found.")
                            End If
                        End Using

                        ' 2. Create a ledger transaction record
                        Using transCommand As New SqlCommand("INSERT INTO CustomerTransactions (CustomerID, TransactionDate, TransactionType, Amount, SaleID, Remarks) VALUES (@CustID, @Date, 'Sale', @Amount, @SaleID, @Remarks)", connection, transaction)
                            ' Each credit sale gets a matching "Sale" ledger row so that the
                            ' balance change above can be traced in GetCustomerLedger.
                            transCommand.Parameters.AddWithValue("@CustID", saleInput.CustomerID.Value)
                            transCommand.Parameters.AddWithValue("@Date", saleInput.SaleDate)
                            transCommand.Parameters.AddWithValue("@Amount", grandTotal)
                            ' Storing SaleID on the ledger row is what lets DeleteSale find and
                            ' reverse this charge later.
                            transCommand.Parameters.AddWithValue("@SaleID", newSaleID)
                            ' Example: sale 57 gets the remark "Bill No. 57".
                            transCommand.Parameters.AddWithValue("@Remarks", $"Bill No. {newSaleID}")
                            transCommand.ExecuteNonQuery()
                        End Using
                    End If

                    ' --- Prepare the object to be returned ---
                    Dim newInvoice As New SaleInvoice With {
                        .SaleID = newSaleID,
                        .CustomerName = saleInput.CustomerName,
                        .CustomerMobile = saleInput.CustomerMobile,
                        .SaleDate = saleInput.SaleDate,
                        .SubTotal = subTotal,
                        .DiscountAmount = saleInput.DiscountAmount,
                        .GrandTotal = grandTotal,
                        .Items = New List(Of SaleInvoiceItem)()
                    }

                    ' 3. Loop through items, deduct stock, and create detail records
                    For Each item In saleInput.Items
                        ' Remaining quantity still to take from batches; it falls as each batch is
                        ' used.
                        Dim qtyToDeduct As Integer = item.Quantity
                        Dim availableBatches As New List(Of AvailableBatchInfo)()
                        ' Batches with an expiry date come first, earliest date first, and batches
                        ' with no expiry date come last; only batches with stock left are listed.
                        ' The join on Items supplies the name, packing and HSN code for the
                        ' invoice line, plus the purchase rate used for profit.
                        Dim fetchBatchesSql As String = "SELECT s.StockID, s.BatchNo, s.CurrentStock, i.PurchaseRate, i.ItemName, i.Packing, i.HSNCode FROM Stock s JOIN Items i ON s.ItemID = i.ItemID WHERE s.ItemID = @Id AND s.CurrentStock > 0 AND i.UserID = @UserID ORDER BY CASE WHEN s.ExpiryDate IS NULL THEN 1 ELSE 0 END, s.ExpiryDate ASC"

                        ' A fresh batch list is loaded for every sale line, so a second line for
                        ' the same item sees the stock already taken by the first one within this
                        ' transaction.
                        Using batchCommand As New SqlCommand(fetchBatchesSql, connection, transaction)
                            batchCommand.Parameters.AddWithValue("@Id", item.ItemID)
                            batchCommand.Parameters.AddWithValue("@UserID", userId)
                            Using reader As SqlDataReader = batchCommand.ExecuteReader()
                                While reader.Read()
                                    ' All batches are read into a list first, because the reader
                                    ' must be closed before the UPDATE and INSERT commands below
                                    ' can run on the same connection.
                                    availableBatches.Add(New AvailableBatchInfo() With {
                                        .StockID = Convert.ToInt32(reader("StockID")),
                                        .BatchNo = reader("BatchNo").ToString(),
                                        .CurrentStock = Convert.ToInt32(reader("CurrentStock")),
                                        .PurchaseRate = Convert.ToDecimal(reader("PurchaseRate")),
                                        .ItemName = reader("ItemName").ToString(),
                                        .Packing = reader("Packing").ToString(),
                                        .HSNCode = reader("HSNCode").ToString()
                                    })
                                End While
                            End Using
                        End Using

                        ' Add the complete item to the invoice's item list for printing
                        If availableBatches.Any() Then
                            ' One invoice line per submitted line, using the name and packing of
                            ' the first batch row; since every batch row comes from the same item,
                            ' these match. A line whose item has no stock left gets no invoice
                            ' line and falls through to the shortage check below.
                            newInvoice.Items.Add(New SaleInvoiceItem() With {
                                .ItemName = availableBatches.First().ItemName,
                                .Packing = availableBatches.First().Packing,
                                .HSNCode = availableBatches.First().HSNCode,
                                .Quantity = item.Quantity,
                                .Rate = item.Rate,
                                .Amount = CDec(item.Quantity) * item.Rate
                            })
                        End If

                        ' Deduct stock batch by batch
                        For Each batch In availableBatches
                            ' Stops before touching later batches once the line is fully covered,
                            ' so no SaleItems row with quantity 0 is written.
                            If qtyToDeduct <= 0 Then Exit For
                            ' Example: a line of 7 against batches holding 5 and 10 takes 5 from
                            ' the first batch and then 2 from the second, leaving 5 and 8.
                            Dim qtyFromThisBatch As Integer = Math.Min(qtyToDeduct, batch.CurrentStock)

                            ' The decrement is relative to the stored value, so the update uses
                            ' the database's current count rather than the value read into the
                            ' list.
                            Using updateStockCmd As New SqlCommand("UPDATE Stock SET CurrentStock = CurrentStock - @deduction WHERE StockID = @sId", connection, transaction)
                                updateStockCmd.Parameters.AddWithValue("@deduction", qtyFromThisBatch)
                                updateStockCmd.Parameters.AddWithValue("@sId", batch.StockID)
                                updateStockCmd.ExecuteNonQuery()
                            End Using
                            ' A line can produce several SaleItems rows, one per batch used.
                            ' Reports sum these rows, and GetSaleDetailsForInvoice merges them
                            ' back into one printed line by item name.
                            Using insertSaleItemCmd As New SqlCommand("INSERT INTO SaleItems (SaleID, ItemID, BatchNo, Quantity, SellingRate, PurchaseRateAtSale) VALUES (@sId, @iId, @batch, @qty, @sRate, @pRate)", connection, transaction)
                                insertSaleItemCmd.Parameters.AddWithValue("@sId", newSaleID)
                                insertSaleItemCmd.Parameters.AddWithValue("@iId", item.ItemID)
                                insertSaleItemCmd.Parameters.AddWithValue("@batch", batch.BatchNo)
                                insertSaleItemCmd.Parameters.AddWithValue("@qty", qtyFromThisBatch)
                                insertSaleItemCmd.Parameters.AddWithValue("@sRate", item.Rate)
                                ' PurchaseRateAtSale is the item's purchase rate from Items at the
                                ' time of sale, the same for every batch, and every profit figure
                                ' in the reports is computed from it.
                                insertSaleItemCmd.Parameters.AddWithValue("@pRate", batch.PurchaseRate)
                                insertSaleItemCmd.ExecuteNonQuery()
                            End Using
                            ' Worked through the example above, qtyToDeduct goes 7 → 2 → 0, and
                            ' the loop exits on the next pass.
                            qtyToDeduct -= qtyFromThisBatch
                        Next
                        ' Lines of the same item together may need more than the stock checked line by line
                        If qtyToDeduct > 0 Then
                            ' Available is what the batches could actually supply. Example: 12
                            ' requested against batches of 5 and 4 leaves qtyToDeduct at 3, so the
                            ' message reports Available: 9, Required: 12, and the whole sale rolls
                            ' back.
                            Throw New Exception($"Not enough stock for item ID {item.ItemID}. Available: {item.Quantity - qtyToDeduct}, Required: {item.Quantity}")
                        End If
                    Next

                    ' --- GENERATE FINAL PAYMENT QR CODE ---
                    Dim upiPaymentString As String = $"upi://pay?pa={shopUpiId}&pn={Uri.EscapeDataString(shopName)}&am={grandTotal.ToString("F2")}&cu=INR&tn=BillNo{newSaleID}"
                    ' The payment string is a UPI payment URI: payee id, URL-escaped shop name,
                    ' amount with two decimals (120 becomes "120.00"), INR currency, and a note
                    ' carrying the bill number.
                    Dim qrGenerator As New QRCodeGenerator()
                    Dim qrCodeData = qrGenerator.CreateQrCode(upiPaymentString, QRCodeGenerator.ECCLevel.Q)
                    Dim pngQrCode = New PngByteQRCode(qrCodeData)
                    ' Renders the QR matrix straight to PNG bytes at 5 pixels per module, so no
                    ' System.Drawing image is created.
                    Dim qrCodeAsBytes As Byte() = pngQrCode.GetGraphic(5, True)
                    ' A data URI lets the client use the string directly as an image source
                    ' without a second request.
                    newInvoice.PaymentQRCodeBase64 = "data:image/png;base64," & Convert.ToBase64String(qrCodeAsBytes)

                    ' If all queries in the transaction are successful, commit the changes
                    transaction.Commit()

                    ' Commit happens before the QR code is returned, but after it is built, so a
                    ' failure while building the QR code also rolls the sale back.
                    Return New With {.success = True, .message = "Bill generated successfully!", .SaleData = newInvoice}

                Catch ex As Exception
                    ' If any error occurs, roll back all database changes
                    transaction.Rollback()
                    ' The exception text goes back to the caller inside the message. SaleData is
                    ' Nothing so the client can tell a failure apart from a sale.
                    Return New With {.success = False, .message = "Error: " & ex.Message, .SaleData = Nothing}
                End Try
            End Using

        End Using

    End Function

    ''' <summary>
    ''' Per-user shop profile, one row per UserID as enforced by the MERGE in SaveShopSettings. Its
    ''' ShopName and UPI_ID feed the payment QR codes.
    ''' </summary>
    Public Class ShopSettings
        Public Property ShopName As String
        Public Property Address As String
        Public Property Phone As String
        Public Property Email As String
        Public Property GSTIN As String
        Public Property UPI_ID As String
        Public Property ThemeImageURL As String
    End Class


    ''' <summary>
    ''' Returns the user's shop profile with every NULL column turned into "". When no row exists it
    ''' returns an object whose fields are all Nothing, not Nothing itself, so callers can always
    ''' read its properties.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetShopSettings() As ShopSettings
        Dim settings As New ShopSettings()
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand("SELECT ShopName, Address, Phone, Email, GSTIN, UPI_ID, ThemeImageURL FROM ShopSettings WHERE UserID = @UserID", connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        ' Columns are read by position, so the SELECT column order must match
                        ' these indexes.
                        settings.ShopName = If(reader.IsDBNull(0), "", reader.GetString(0))
                        settings.Address = If(reader.IsDBNull(1), "", reader.GetString(1))
                        settings.Phone = If(reader.IsDBNull(2), "", reader.GetString(2))
                        settings.Email = If(reader.IsDBNull(3), "", reader.GetString(3))
                        settings.GSTIN = If(reader.IsDBNull(4), "", reader.GetString(4))
                        settings.UPI_ID = If(reader.IsDBNull(5), "", reader.GetString(5))
                        settings.ThemeImageURL = If(reader.IsDBNull(6), "", reader.GetString(6))
                    End If
                End Using
            End Using
        End Using
        ' GetSaleDetailsForInvoice relies on this never being Nothing when it reads UPI_ID and
        ' ShopName.
        Return settings
    End Function
    ''' <summary>
    ''' Inserts the user's profile the first time and updates it afterwards, in one statement, so
    ''' the page can save without knowing whether a row exists.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveShopSettings(settings As ShopSettings) As Object
        Try
            Using connection As New SqlConnection(ConString)
                ' The source is a single row holding only the user id; a match updates every field
                ' and no match inserts a row, keeping at most one row per user as long as only
                ' this statement writes the table.
                Dim query As String = "
                    MERGE ShopSettings AS Target
                    USING (SELECT @UserID AS UserID) AS Source
                    ON Target.UserID = Source.UserID
                    WHEN MATCHED THEN
                        UPDATE SET ShopName = @ShopName, Address = @Address, Phone = @Phone, Email = @Email, GSTIN = @GSTIN, UPI_ID = @UPI_ID, ThemeImageURL = @ThemeImageURL
                    WHEN NOT MATCHED THEN
                        INSERT (UserID, ShopName, Address, Phone, Email, GSTIN, UPI_ID, ThemeImageURL)
                        VALUES (@UserID, @ShopName, @Address, @Phone, @Email, @GSTIN, @UPI_ID, @ThemeImageURL);
                "
                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    ' Blank text fields are stored as NULL, which GetShopSettings turns back into
                    ' "", so a blank field round-trips as blank.
                    command.Parameters.AddWithValue("@ShopName", GetValueOrDBNull(settings.ShopName))
                    command.Parameters.AddWithValue("@Address", GetValueOrDBNull(settings.Address))
                    command.Parameters.AddWithValue("@Phone", GetValueOrDBNull(settings.Phone))
                    command.Parameters.AddWithValue("@Email", GetValueOrDBNull(settings.Email))
                    command.Parameters.AddWithValue("@GSTIN", GetValueOrDBNull(settings.GSTIN))
                    command.Parameters.AddWithValue("@UPI_ID", GetValueOrDBNull(settings.UPI_ID))
                    command.Parameters.AddWithValue("@ThemeImageURL", GetValueOrDBNull(settings.ThemeImageURL))
                    connection.Open()
                    command.ExecuteNonQuery()
                End Using
            End Using
            ' The statement's row count is not checked; a successful run of the MERGE counts as
            ' success.
            Return New With {.success = True, .message = "Settings saved successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "Error saving settings: " & ex.Message}
        End Try
    End Function


    ' --- START: Customer Ledger Functions ---
    Public Class Customer
        Public Property CustomerID As Integer
        Public Property CustomerName As String
        Public Property Mobile As String
        Public Property Address As String
        ''' <summary>
        ''' Running balance owed by the customer: credit sales add the grand total, payments
        ''' subtract the amount, and DeleteSale subtracts a reversed credit sale. It can go below
        ''' zero when payments exceed charges.
        ''' </summary>
        Public Property CurrentBalance As Decimal
    End Class

    ''' <summary>
    ''' One ledger entry; the code writes TransactionType as "Sale" from SaveSale and "Payment" from
    ''' SaveCustomerPayment, and in both cases Amount is stored as a positive value.
    ''' </summary>
    Public Class CustomerTransaction
        Public Property TransactionID As Integer
        Public Property TransactionDate As DateTime
        Public Property TransactionType As String ' "Sale" or "Payment"
        Public Property Amount As Decimal
        Public Property Remarks As String
    End Class

    ''' <summary>
    ''' Bundles the customer profile with the ledger history so the client fetches both in one call.
    ''' </summary>
    Public Class LedgerData
        Public Property Details As Customer
        Public Property Transactions As List(Of CustomerTransaction)
    End Class

    ''' <summary>
    ''' Builds the ledger view in two steps: the profile through GetCustomerById and then the ledger
    ''' entries. Details is Nothing when the customer does not belong to this user, and the entry
    ''' list is then empty because the join below applies the same ownership filter.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetCustomerLedger(ByVal customerId As Integer) As LedgerData
        Dim ledger As New LedgerData()
        Using connection As New SqlConnection(ConString)
            connection.Open()
            ' GetCustomerById opens its own connection; the connection opened above is used only
            ' for the ledger query.
            ledger.Details = GetCustomerById(customerId)
            ledger.Transactions = New List(Of CustomerTransaction)()

            ' Newest first. Entries on the same date are ordered by descending TransactionID,
            ' which keeps rows written in the same day in reverse order of insertion.
            Dim query As String = "SELECT ct.TransactionID, ct.TransactionDate, ct.TransactionType, ct.Amount, ct.Remarks FROM CustomerTransactions ct JOIN Customers c ON ct.CustomerID = c.CustomerID WHERE ct.CustomerID = @CustID AND c.UserID = @UserID ORDER BY ct.TransactionDate DESC, ct.TransactionID DESC"
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@CustID", customerId)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Remarks may be NULL for payments saved without remarks, so it is turned
                        ' into ""; the other columns are read as non-null values and would throw
                        ' on NULL.
                        ledger.Transactions.Add(New CustomerTransaction() With {
                            .TransactionID = reader.GetInt32(0),
                            .TransactionDate = reader.GetDateTime(1),
                            .TransactionType = reader.GetString(2),
                            .Amount = reader.GetDecimal(3),
                            .Remarks = If(reader.IsDBNull(4), "", reader.GetString(4))
                        })
                    End While
                End Using
            End Using
        End Using
        Return ledger
    End Function

    ''' <summary>
    ''' Records a customer payment: the balance decrease and the "Payment" ledger row are written in
    ''' one transaction, so they either both land or neither does. The amount is not checked against
    ''' the balance, so paying more than is owed leaves a negative balance.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveCustomerPayment(customerId As Integer, amount As Decimal, paymentDate As DateTime, remarks As String) As Object
        Dim userId As Integer = CurrentUserID
        Using connection As New SqlConnection(ConString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    ' 1. Update customer's balance (Debit entry - reduces balance)
                    Dim balanceQuery As String = "UPDATE Customers SET CurrentBalance = CurrentBalance - @Amount WHERE CustomerID = @CustID AND UserID = @UserID"
                    Using balanceCommand As New SqlCommand(balanceQuery, connection, transaction)
                        balanceCommand.Parameters.AddWithValue("@Amount", amount)
                        balanceCommand.Parameters.AddWithValue("@CustID", customerId)
                        balanceCommand.Parameters.AddWithValue("@UserID", userId)
                        ' Zero rows means the customer id is unknown or belongs to another user;
                        ' throwing here rolls back before any ledger row is written.
                        If balanceCommand.ExecuteNonQuery() = 0 Then
                            Throw New Exception("Customer not found.")
                        End If
                    End Using

                    ' 2. Create a ledger transaction record for the payment
                    Dim transQuery As String = "INSERT INTO CustomerTransactions (CustomerID, TransactionDate, TransactionType, Amount, Remarks) VALUES (@CustID, @Date, 'Payment', @Amount, @Remarks)"
                    ' A payment row has no SaleID, which keeps it out of the reversal done by
                    ' DeleteSale.
                    Using transCommand As New SqlCommand(transQuery, connection, transaction)
                        transCommand.Parameters.AddWithValue("@CustID", customerId)
                        transCommand.Parameters.AddWithValue("@Date", paymentDate)
                        transCommand.Parameters.AddWithValue("@Amount", amount)
                        transCommand.Parameters.AddWithValue("@Remarks", GetValueOrDBNull(remarks))
                        transCommand.ExecuteNonQuery()
                    End Using

                    ' The caller receives the outcome as a success flag, not as an exception, on
                    ' both paths.
                    transaction.Commit()
                    Return New With {.success = True, .message = "Payment received successfully!"}
                Catch ex As Exception
                    transaction.Rollback()
                    Return New With {.success = False, .message = "Error: " & ex.Message}
                End Try
            End Using
        End Using
    End Function
    ' --- END: Customer Ledger Functions ---

    ' --- START: Expenses Ledger Functions ---
    Public Class Expense
        Public Property ExpenseID As Integer
        Public Property ExpenseDate As DateTime
        Public Property Category As String
        Public Property Amount As Decimal
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Lists active expenses of the user within a date range, newest first. The two strings are
    ''' parsed on the server, so their expected format follows the server's culture.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetExpenses(ByVal startDate As String, ByVal endDate As String) As List(Of Expense)
        Dim expenses As New List(Of Expense)()
        ' DateTime.Parse throws a FormatException for unreadable input; there is no Try here, so
        ' the call fails.
        Dim fromDate As DateTime = DateTime.Parse(startDate)
        Dim toDate As DateTime = DateTime.Parse(endDate)

        Using connection As New SqlConnection(ConString)
            ' BETWEEN includes both ends. Soft-deleted expenses (IsActive = 0) are left out here
            ' and in the monthly totals.
            Dim query As String = "SELECT ExpenseID, ExpenseDate, Category, Amount, Description FROM Expenses WHERE UserID = @UserID AND IsActive = 1 AND ExpenseDate BETWEEN @StartDate AND @EndDate ORDER BY ExpenseDate DESC"
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                command.Parameters.AddWithValue("@StartDate", fromDate)
                command.Parameters.AddWithValue("@EndDate", toDate)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        expenses.Add(New Expense() With {
                            .ExpenseID = Convert.ToInt32(reader("ExpenseID")),
                            .ExpenseDate = Convert.ToDateTime(reader("ExpenseDate")),
                            .Category = reader("Category").ToString(),
                            .Amount = Convert.ToDecimal(reader("Amount")),
                            .Description = reader("Description").ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return expenses
    End Function

    ''' <summary>
    ''' Soft-deletes an expense by clearing IsActive, so the row remains but no longer appears in
    ''' GetExpenses or the monthly report; calling it again on the same id still matches and reports
    ''' success.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function DeleteExpense(ByVal expenseId As Integer) As Object
        Try
            Using connection As New SqlConnection(ConString)
                ' --- A typical query for a soft delete ---
                ' 1. Adds the WHERE clause to ensure ONLY expenses owned by the logged-in user can be deleted.
                ' 2. Updates the IsActive status to 0 instead of removing the row.
                Dim query As String = "UPDATE Expenses SET IsActive = 0 WHERE ExpenseID = @Id AND UserID = @UserID"

                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@Id", expenseId)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID) ' This is the crucial security check

                    connection.Open()
                    Dim rowsAffected As Integer = command.ExecuteNonQuery()

                    ' This check is important. If rowsAffected is 0, it means either:
                    ' a) The expenseId was invalid.
                    ' b) The expense was already deleted.
                    ' c) The user is trying to delete an expense that belongs to someone else.
                    If rowsAffected > 0 Then
                        Return New With {.success = True, .message = "Expense deleted successfully."}
                    Else
                        Return New With {.success = False, .message = "Expense not found or you do not have permission to delete it."}
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return New With {.success = False, .message = "An error occurred: " & ex.Message}
        End Try
    End Function
    ' --- END: Expenses Ledger Functions ---


    ' --- START: Dashboard Functions ---


    Public Class DashboardData
        Public Property TodaySales As Decimal
        Public Property TodayProfit As Decimal
        Public Property LowStockItems As Integer
        Public Property TotalProducts As Integer
        Public Property ExpiringItemsCount As Integer
        ''' <summary>
        ''' Pairs of weekday abbreviation and sales total, in date order; a day with no sales has no
        ''' pair.
        ''' </summary>
        Public Property WeeklySales As List(Of KeyValuePair(Of String, Decimal))
        ''' <summary>
        ''' Pairs of item name and total quantity sold, at most five, largest first.
        ''' </summary>
        Public Property TopProducts As List(Of KeyValuePair(Of String, Integer))
    End Class

    ' This single method gets all data for the dashboard
    <WebMethod(enableSession:=True)>
    Public Shared Function GetDashboardData(ByVal selectedDate As String) As DashboardData
        ' Collects every dashboard figure in three queries on a single connection; all of them are
        ' scoped to the user, but only the first one depends on the selected date.
        Dim data As New DashboardData()
        ' The date string is parsed on the server and only its date part is used, so any time of
        ' day in it is ignored.
        Dim reportDate As DateTime = DateTime.Parse(selectedDate)
        Dim userId As Integer = CurrentUserID

        Using connection As New SqlConnection(ConString)
            connection.Open()

            ' Query 1: Get key statistics for the selected date
            Dim statsQuery As String = "DECLARE @DateParam DATE = @pSelectedDate; " _
                                 & "DECLARE @UID INT = @pUserID; " _
                                 & "SELECT " _
                                 & "(SELECT ISNULL(SUM(GrandTotal), 0) FROM Sales WHERE CAST(SaleDate AS DATE) = @DateParam AND UserID = @UID) AS TodaySales, " _
                                 & "(SELECT ISNULL(SUM(si.Quantity * (si.SellingRate - si.PurchaseRateAtSale)), 0) FROM SaleItems si JOIN Sales s ON si.SaleID = s.SaleID WHERE CAST(s.SaleDate AS DATE) = @DateParam AND s.UserID = @UID) AS TodayProfit, " _
                                 & "(SELECT COUNT(*) FROM (SELECT i.ItemID FROM Items i LEFT JOIN Stock s ON i.ItemID = s.ItemID WHERE i.UserID = @UID AND i.IsActive = 1 GROUP BY i.ItemID, i.MinStockLevel HAVING ISNULL(SUM(s.CurrentStock), 0) <= i.MinStockLevel) AS LowStockSubQuery) AS LowStockItems, " _
                                 & "(SELECT COUNT(ItemID) FROM Items WHERE IsActive = 1 AND UserID = @UID) AS TotalProducts, " _
                                 & "(SELECT COUNT(DISTINCT s.ItemID) FROM Stock s JOIN Items i ON s.ItemID = i.ItemID WHERE i.UserID = @UID AND s.CurrentStock > 0 AND s.ExpiryDate BETWEEN GETDATE() AND DATEADD(day, 60, GETDATE())) AS ExpiringItemsCount;"

            ' One round trip returns a single row of five figures. Sales and profit compare the
            ' date part of SaleDate with the selected day. Profit is quantity × (selling rate −
            ' purchase rate at sale) over SaleItems, so the sale's DiscountAmount does not reduce
            ' it, while TodaySales uses the discounted GrandTotal.
            Using statsCmd As New SqlCommand(statsQuery, connection)
                ' The @p parameters are copied into typed local variables at the top of the batch,
                ' so the subqueries compare against a DATE and an INT.
                statsCmd.Parameters.AddWithValue("@pSelectedDate", reportDate.Date)
                statsCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = statsCmd.ExecuteReader()
                    If reader.Read() Then
                        data.TodaySales = Convert.ToDecimal(reader("TodaySales"))
                        data.TodayProfit = Convert.ToDecimal(reader("TodayProfit"))
                        ' Low stock counts active items whose total across batches is at or below
                        ' MinStockLevel. The LEFT JOIN and ISNULL count an item with no Stock rows
                        ' as 0. Example: minimum 10 with batches of 4 and 3 gives 7, which counts.
                        data.LowStockItems = Convert.ToInt32(reader("LowStockItems"))
                        data.TotalProducts = Convert.ToInt32(reader("TotalProducts"))
                        ' Counts distinct items that have at least one batch in stock expiring
                        ' between now and 60 days ahead; batches with no expiry date never count.
                        data.ExpiringItemsCount = Convert.ToInt32(reader("ExpiringItemsCount"))
                    End If
                End Using
            End Using

            ' Query 2: Get sales for the last 7 days
            data.WeeklySales = New List(Of KeyValuePair(Of String, Decimal))()
            ' Groups by both the weekday name and the calendar date, so each date yields its own
            ' row and the rows can be sorted by date. This window does not depend on the selected
            ' date.
            Dim weeklyQuery As String = "SELECT FORMAT(SaleDate, 'ddd') AS Day, SUM(GrandTotal) AS Total FROM Sales WHERE SaleDate >= DATEADD(day, -6, GETDATE()) AND UserID = @pUserID GROUP BY FORMAT(SaleDate, 'ddd'), CAST(SaleDate as DATE) ORDER BY CAST(SaleDate as DATE)"
            Using weeklyCmd As New SqlCommand(weeklyQuery, connection)
                weeklyCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = weeklyCmd.ExecuteReader()
                    While reader.Read()
                        data.WeeklySales.Add(New KeyValuePair(Of String, Decimal)(reader("Day").ToString(), Convert.ToDecimal(reader("Total"))))
                    End While
                End Using
            End Using

            ' Query 3: Get top 5 selling products of all time
            ' This query does not filter by a specific date.
            data.TopProducts = New List(Of KeyValuePair(Of String, Integer))()
            ' Ranked by quantity over all time; items are grouped by name, so two items that share
            ' a name add up as one.
            Dim topProductsQuery As String = "SELECT TOP 5 i.ItemName, SUM(si.Quantity) as TotalQty FROM SaleItems si JOIN Sales s ON s.SaleID = si.SaleID JOIN Items i ON si.ItemID = i.ItemID WHERE s.UserID = @pUserID GROUP BY i.ItemName ORDER BY TotalQty DESC"
            Using topProductsCmd As New SqlCommand(topProductsQuery, connection)
                topProductsCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = topProductsCmd.ExecuteReader()
                    While reader.Read()
                        data.TopProducts.Add(New KeyValuePair(Of String, Integer)(reader("ItemName").ToString(), Convert.ToInt32(reader("TotalQty"))))
                    End While
                End Using
            End Using
        End Using

        ' If the stats row were missing, the five figures would stay at their default of 0.
        Return data
    End Function
    ' --- END: Dashboard Functions ---

    Public Class DailyReportData
        Public Property TotalSales As Decimal
        Public Property TotalProfit As Decimal
        ''' <summary>
        ''' Sale rows are HistoryRecord objects whose InvoiceNum carries the customer's mobile
        ''' number; purchase rows carry the supplier's invoice number.
        ''' </summary>
        Public Property SalesTransactions As List(Of HistoryRecord)
        Public Property PurchaseTransactions As List(Of HistoryRecord)
    End Class

    ''' <summary>
    ''' Builds a one-day report for the user: the day's sales, the day's purchases, and total sales
    ''' with profit, each from its own query on one connection.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetDailyReportData(ByVal reportDate As String) As DailyReportData
        Dim reportData As New DailyReportData()
        Dim dateToQuery As DateTime = DateTime.Parse(reportDate)
        Dim userId As Integer = CurrentUserID

        reportData.SalesTransactions = New List(Of HistoryRecord)()
        reportData.PurchaseTransactions = New List(Of HistoryRecord)()

        Using connection As New SqlConnection(ConString)
            connection.Open()

            ' Fetch all sales for the selected date
            Dim salesQuery As String = "SELECT SaleID, SaleDate, CustomerName, CustomerMobile, GrandTotal FROM Sales WHERE CAST(SaleDate AS DATE) = @Date AND UserID = @UserID ORDER BY SaleDate ASC"
            ' CAST to DATE drops the time of SaleDate, so every sale made at any time on the
            ' chosen day matches.
            Using salesCommand As New SqlCommand(salesQuery, connection)
                salesCommand.Parameters.AddWithValue("@Date", dateToQuery.Date)
                salesCommand.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = salesCommand.ExecuteReader()
                    While reader.Read()
                        ' CustomerMobile goes into InvoiceNum; a NULL mobile becomes "".
                        reportData.SalesTransactions.Add(New HistoryRecord() With {
                            .ID = Convert.ToInt32(reader("SaleID")),
                            .TransactionDate = Convert.ToDateTime(reader("SaleDate")),
                            .PartyName = reader("CustomerName").ToString(),
                            .InvoiceNum = reader("CustomerMobile").ToString(),
                            .Amount = Convert.ToDecimal(reader("GrandTotal"))
                        })
                    End While
                End Using
            End Using

            ' Fetch all purchases for the selected date
            Dim purchasesQuery As String = "SELECT p.PurchaseID, p.InvoiceDate, s.SupplierName, p.InvoiceNumber, p.TotalAmount FROM Purchases p JOIN Suppliers s ON p.SupplierID = s.SupplierID WHERE CAST(p.InvoiceDate AS DATE) = @Date AND p.UserID = @UserID ORDER BY p.InvoiceDate ASC"
            ' The inner join on Suppliers means a purchase whose supplier row is missing is not
            ' listed.
            Using purchasesCommand As New SqlCommand(purchasesQuery, connection)
                purchasesCommand.Parameters.AddWithValue("@Date", dateToQuery.Date)
                purchasesCommand.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = purchasesCommand.ExecuteReader()
                    While reader.Read()
                        reportData.PurchaseTransactions.Add(New HistoryRecord() With {
                            .ID = Convert.ToInt32(reader("PurchaseID")),
                            .TransactionDate = Convert.ToDateTime(reader("InvoiceDate")),
                            .PartyName = reader("SupplierName").ToString(),
                            .InvoiceNum = reader("InvoiceNumber").ToString(),
                            .Amount = Convert.ToDecimal(reader("TotalAmount"))
                        })
                    End While
                End Using
            End Using

            ' Fetch total sales and profit for the day
            Dim totalsQuery As String = "SELECT ISNULL(SUM(GrandTotal), 0) AS TotalSales, " _
                                      & "ISNULL((SELECT SUM(si.Quantity * (si.SellingRate - si.PurchaseRateAtSale)) FROM SaleItems si JOIN Sales s ON si.SaleID = s.SaleID WHERE CAST(s.SaleDate AS DATE) = @Date AND s.UserID = @UserID), 0) AS TotalProfit " _
                                      & "FROM Sales WHERE CAST(SaleDate AS DATE) = @Date AND UserID = @UserID"
            ' The outer SELECT is an aggregate with no GROUP BY, so it always returns one row,
            ' with 0 sales on an empty day. Profit is a scalar subquery using the same quantity ×
            ' (selling − purchase rate at sale) rule as the dashboard.
            Using totalsCommand As New SqlCommand(totalsQuery, connection)
                totalsCommand.Parameters.AddWithValue("@Date", dateToQuery.Date)
                totalsCommand.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = totalsCommand.ExecuteReader()
                    ' Read is expected to succeed every time because of the single aggregate row
                    ' described above.
                    If reader.Read() Then
                        reportData.TotalSales = Convert.ToDecimal(reader("TotalSales"))
                        reportData.TotalProfit = Convert.ToDecimal(reader("TotalProfit"))
                    End If
                End Using
            End Using
        End Using

        Return reportData
    End Function

    ' --- START: Monthly Report Functions ---
    Public Class MonthlyReportData
        Public Property TotalSales As Decimal
        Public Property TotalPurchases As Decimal
        Public Property TotalExpenses As Decimal
        Public Property GrossProfit As Decimal
        ''' <summary>
        ''' GrossProfit minus TotalExpenses; purchases are reported but play no part in either
        ''' profit figure.
        ''' </summary>
        Public Property NetProfit As Decimal
        Public Property TopSellingItemsByValue As List(Of KeyValuePair(Of String, Decimal))
        Public Property TopSellingItemsByQuantity As List(Of KeyValuePair(Of String, Integer))
        ''' <summary>
        ''' One entry per date that has a sale or a purchase; dates without either have no entry.
        ''' </summary>
        Public Property DailySummaries As List(Of DailySummary)
    End Class

    ''' <summary>
    ''' One row of the monthly chart and table: the day's sales, purchases and profit.
    ''' </summary>
    Public Class DailySummary
        Public Property SummaryDate As DateTime
        Public Property TotalSales As Decimal
        Public Property TotalPurchases As Decimal
        Public Property TotalProfit As Decimal
    End Class

    ''' <summary>
    ''' Monthly report for the user: headline figures, two top-five lists and a per-day breakdown,
    ''' built by four queries that share the same start date, end date and user parameters.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetMonthlyReportData(ByVal reportMonth As String) As MonthlyReportData
        Dim reportData As New MonthlyReportData()
        ' The input 'reportMonth' is expected as "YYYY-MM"
        Dim year As Integer = Integer.Parse(reportMonth.Split("-"c)(0))
        ' Splitting on "-" takes the first two parts as year and month; input without a dash or
        ' with non-numeric parts throws, and the call fails since there is no Try.
        Dim month As Integer = Integer.Parse(reportMonth.Split("-"c)(1))

        ' A month outside 1 to 12 makes this constructor throw ArgumentOutOfRangeException.
        Dim startDate As New DateTime(year, month, 1)
        ' The last day of the month: for a February in a leap year, adding one month to the 1st
        ' and stepping back a day gives the 29th.
        Dim endDate As DateTime = startDate.AddMonths(1).AddDays(-1)
        Dim userId As Integer = CurrentUserID

        Using connection As New SqlConnection(ConString)
            connection.Open()

            ' Sales use a half-open range up to the day after the month ends, so sales at any time
            ' on the last day are included. Purchases and expenses are compared with the DATE end
            ' value directly. Profit follows the same item-level rule as the daily report.
            Dim kpiQuery As String = "DECLARE @StartDate DATE = @pStartDate, @EndDate DATE = @pEndDate, @EndDatePlusOne DATE = DATEADD(day, 1, @pEndDate), " _
                               & "@UID INT = @pUserID; " _
                               & "SELECT " _
                               & "ISNULL((SELECT SUM(GrandTotal) FROM Sales WHERE SaleDate >= @StartDate AND SaleDate < @EndDatePlusOne AND UserID = @UID), 0) AS TotalSales, " _
                               & "ISNULL((SELECT SUM(TotalAmount) FROM Purchases WHERE InvoiceDate >= @StartDate AND InvoiceDate <= @EndDate AND UserID = @UID), 0) AS TotalPurchases, " _
                               & "ISNULL((SELECT SUM(si.Quantity * (si.SellingRate - si.PurchaseRateAtSale)) FROM SaleItems si JOIN Sales s ON si.SaleID = s.SaleID WHERE s.SaleDate >= @StartDate AND s.SaleDate < @EndDatePlusOne AND s.UserID = @UID), 0) AS GrossProfit, " _
                               & "ISNULL((SELECT SUM(Amount) FROM Expenses WHERE IsActive=1 AND ExpenseDate >= @StartDate AND ExpenseDate <= @EndDate AND UserID = @UID), 0) AS TotalExpenses;"

            ' Every subquery is wrapped in ISNULL, so the single row holds zeros for a month with
            ' no activity instead of NULLs.
            Using kpiCmd As New SqlCommand(kpiQuery, connection)
                kpiCmd.Parameters.AddWithValue("@pStartDate", startDate.Date)
                kpiCmd.Parameters.AddWithValue("@pEndDate", endDate.Date)
                kpiCmd.Parameters.AddWithValue("@pUserID", userId)

                Using reader As SqlDataReader = kpiCmd.ExecuteReader()
                    If reader.Read() Then
                        reportData.TotalSales = reader.GetDecimal(0)
                        reportData.TotalPurchases = reader.GetDecimal(1)
                        reportData.GrossProfit = reader.GetDecimal(2)
                        reportData.TotalExpenses = reader.GetDecimal(3)
                        ' Example: gross profit 5000 and expenses 1200 give a net profit of 3800.
                        reportData.NetProfit = reportData.GrossProfit - reportData.TotalExpenses
                    End If
                End Using
            End Using

            reportData.TopSellingItemsByValue = New List(Of KeyValuePair(Of String, Decimal))()
            ' Ranks items by selling value before discount, quantity × selling rate, over the
            ' month's sales rows, keeping the top five; items are grouped by name.
            Dim topValueQuery As String = "SELECT TOP 5 i.ItemName, SUM(si.Quantity * si.SellingRate) as TotalValue " _
                                    & "FROM SaleItems si " _
                                    & "JOIN Items i ON si.ItemID = i.ItemID " _
                                    & "JOIN Sales s ON si.SaleID = s.SaleID " _
                                    & "WHERE s.SaleDate >= @pStartDate AND s.SaleDate < DATEADD(day, 1, @pEndDate) AND s.UserID = @pUserID " _
                                    & "GROUP BY i.ItemName ORDER BY TotalValue DESC;"
            Using itemsCmd As New SqlCommand(topValueQuery, connection)
                itemsCmd.Parameters.AddWithValue("@pStartDate", startDate.Date)
                itemsCmd.Parameters.AddWithValue("@pEndDate", endDate.Date)
                itemsCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = itemsCmd.ExecuteReader()
                    While reader.Read()
                        reportData.TopSellingItemsByValue.Add(New KeyValuePair(Of String, Decimal)(reader.GetString(0), reader.GetDecimal(1)))
                    End While
                End Using
            End Using


            reportData.TopSellingItemsByQuantity = New List(Of KeyValuePair(Of String, Integer))()
            ' Same month and grouping as above, ranked by units sold instead of value.
            Dim topQtyQuery As String = "SELECT TOP 5 i.ItemName, SUM(si.Quantity) as TotalQuantity " _
                                    & "FROM SaleItems si " _
                                    & "JOIN Items i ON si.ItemID = i.ItemID " _
                                    & "JOIN Sales s ON si.SaleID = s.SaleID " _
                                    & "WHERE s.SaleDate >= @pStartDate AND s.SaleDate < DATEADD(day, 1, @pEndDate) AND s.UserID = @pUserID " _
                                    & "GROUP BY i.ItemName ORDER BY TotalQuantity DESC;"
            Using topQtyCmd As New SqlCommand(topQtyQuery, connection)
                topQtyCmd.Parameters.AddWithValue("@pStartDate", startDate.Date)
                topQtyCmd.Parameters.AddWithValue("@pEndDate", endDate.Date)
                topQtyCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = topQtyCmd.ExecuteReader()
                    While reader.Read()
                        ' GetInt32 assumes SUM of the quantity column comes back as an int.
                        reportData.TopSellingItemsByQuantity.Add(New KeyValuePair(Of String, Integer)(reader.GetString(0), reader.GetInt32(1)))
                    End While
                End Using
            End Using

            ' Get daily summary for the chart and table
            reportData.DailySummaries = New List(Of DailySummary)()
            ' Each of the three UNION ALL branches fills one measure and puts 0 in the other two,
            ' so grouping by date adds them into one row per day. Example: a day with one sale of
            ' 120 and one purchase of 500 yields sales 120, purchases 500, and that sale's item
            ' profit.
            Dim dailyQuery As String = "SELECT T.TxnDate, " _
                                    & "ISNULL(SUM(T.Sales), 0) as DailySales, " _
                                    & "ISNULL(SUM(T.Purchases), 0) as DailyPurchases, " _
                                    & "ISNULL(SUM(T.Profit), 0) as DailyProfit " _
                                    & "FROM (" _
                                    & "SELECT CAST(SaleDate AS DATE) as TxnDate, GrandTotal as Sales, 0 as Purchases, 0 as Profit FROM Sales WHERE SaleDate >= @pStartDate AND SaleDate < DATEADD(day, 1, @pEndDate) AND UserID = @pUserID " _
                                    & "UNION ALL " _
                                    & "SELECT CAST(InvoiceDate AS DATE) as TxnDate, 0 as Sales, TotalAmount as Purchases, 0 as Profit FROM Purchases WHERE InvoiceDate >= @pStartDate AND InvoiceDate <= @pEndDate AND UserID = @pUserID " _
                                    & "UNION ALL " _
                                    & "SELECT CAST(s.SaleDate AS DATE) as TxnDate, 0 as Sales, 0 as Purchases, (si.Quantity * (si.SellingRate - si.PurchaseRateAtSale)) as Profit FROM SaleItems si JOIN Sales s ON si.SaleID = s.SaleID WHERE s.SaleDate >= @pStartDate AND s.SaleDate < DATEADD(day, 1, @pEndDate) AND s.UserID = @pUserID" _
                                    & ") T " _
                                    & "GROUP BY T.TxnDate ORDER BY T.TxnDate;"
            Using dailyCmd As New SqlCommand(dailyQuery, connection)
                dailyCmd.Parameters.AddWithValue("@pStartDate", startDate.Date)
                dailyCmd.Parameters.AddWithValue("@pEndDate", endDate.Date)
                dailyCmd.Parameters.AddWithValue("@pUserID", userId)
                Using reader As SqlDataReader = dailyCmd.ExecuteReader()
                    While reader.Read()
                        ' Values are read by position: date, sales, purchases, profit.
                        reportData.DailySummaries.Add(New DailySummary() With {
                        .SummaryDate = reader.GetDateTime(0),
                        .TotalSales = reader.GetDecimal(1),
                        .TotalPurchases = reader.GetDecimal(2),
                        .TotalProfit = reader.GetDecimal(3)
                    })
                    End While
                End Using
            End Using
        End Using

        Return reportData
    End Function
    ' --- END: Monthly Report Functions ---

    ' This function sends all three lists of active records
    Public Class SimpleItem
        ''' <summary>
        ''' Lightweight item entry for pick lists, with only the fields a selector needs.
        ''' </summary>
        Public Property ItemID As Integer
        Public Property ItemName As String
        Public Property Packing As String
    End Class

    ''' <summary>
    ''' Loads the active items, all suppliers, and active customers of the user in one call, each
    ''' list sorted by name, and returns them as one anonymous object.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetInitialData() As Object
        Dim items As New List(Of SimpleItem)()
        Dim suppliers As New List(Of Supplier)()
        ' Customers here carry only id, name and mobile; Address stays Nothing and CurrentBalance
        ' stays 0, so this list cannot be used to show balances.
        Dim customers As New List(Of Customer)()
        Dim userId As Integer = CurrentUserID
        Using connection As New SqlConnection(ConString)
            connection.Open()
            ' Get Items
            Using command As New SqlCommand("SELECT ItemID, ItemName, Packing FROM Items WHERE IsActive = 1 AND UserID = @UserID ORDER BY ItemName", connection)
                ' Soft-deleted items are left out, so they cannot be picked for new sales or
                ' purchases.
                command.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        items.Add(New SimpleItem() With {
                            .ItemID = Convert.ToInt32(reader("ItemID")),
                            .ItemName = reader("ItemName").ToString(),
                            .Packing = reader("Packing").ToString()
                        })
                    End While
                End Using
            End Using

            ' Get Suppliers
            Using command As New SqlCommand("SELECT SupplierID, SupplierName FROM Suppliers WHERE UserID = @UserID ORDER BY SupplierName", connection)
                command.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Suppliers have no active flag; every supplier of the user is listed.
                        suppliers.Add(New Supplier() With {
                            .SupplierID = Convert.ToInt32(reader("SupplierID")),
                            .SupplierName = reader("SupplierName").ToString()
                        })
                    End While
                End Using
            End Using

            ' Get Customers
            Using command As New SqlCommand("SELECT CustomerID, CustomerName, Mobile FROM Customers WHERE IsActive = 1 AND UserID = @UserID ORDER BY CustomerName", connection)
                command.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        customers.Add(New Customer() With {
                            .CustomerID = Convert.ToInt32(reader("CustomerID")),
                            .CustomerName = reader("CustomerName").ToString(),
                            .Mobile = reader("Mobile").ToString()
                        })
                    End While
                End Using
            End Using
        End Using

        ' Return all three lists
        Return New With {.Items = items, .Suppliers = suppliers, .Customers = customers}
    End Function

    ' --- START: Item Functions ---
    Public Class Item
        Public Property ItemID As Integer
        Public Property ItemName As String
        Public Property Packing As String
        Public Property Company As String
        Public Property PurchaseRate As Decimal
        Public Property SellingRate As Decimal
        ''' <summary>
        ''' Nullable so that a missing MRP can round-trip as NULL through GetItems, GetItemById and
        ''' SaveItem.
        ''' </summary>
        Public Property MRP As Decimal?
        Public Property HSNCode As String
        Public Property MinStockLevel As Integer
    End Class

    ''' <summary>
    ''' An item plus its stock summed over all batches, as returned by GetItemById.
    ''' </summary>
    Public Class ItemWithStock
        Inherits Item
        Public Property CurrentStock As Integer
    End Class

    ' This function reads from the Items table. Stock will be calculated later based on purchases.
    <WebMethod(enableSession:=True)>
    Public Shared Function GetItems() As List(Of Item)
        ' Reads full details of active items only; stock is not included, GetItemById supplies it
        ' for one item.
        Dim items As New List(Of Item)()
        Using connection As New SqlConnection(ConString)
            ' SELECT * reads by column name below, so the Items table must keep these column
            ' names.
            Using command As New SqlCommand("SELECT * FROM Items WHERE IsActive = 1 AND UserID = @UserID ORDER BY ItemName", connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' MRP is checked for DBNull and becomes Nothing; the other numeric columns
                        ' are converted directly and would throw on NULL.
                        items.Add(New Item() With {
                                .ItemID = Convert.ToInt32(reader("ItemID")),
                                .ItemName = reader("ItemName").ToString(),
                                .Packing = reader("Packing").ToString(),
                                .Company = reader("Company").ToString(),
                                .PurchaseRate = Convert.ToDecimal(reader("PurchaseRate")),
                                .SellingRate = Convert.ToDecimal(reader("SellingRate")),
                                .MRP = If(reader("MRP") IsNot DBNull.Value, CType(Convert.ToDecimal(reader("MRP")), Decimal?), Nothing),
                                .HSNCode = reader("HSNCode").ToString(),
                                .MinStockLevel = Convert.ToInt32(reader("MinStockLevel"))
                            })
                    End While
                End Using
            End Using
        End Using
        Return items
    End Function
    ' This calculates total stock from the Stock table
    <WebMethod(enableSession:=True)>
    Public Shared Function GetItemById(id As Integer) As ItemWithStock
        Dim item As ItemWithStock = Nothing
        ' The derived table sums CurrentStock per item over all batches; the LEFT JOIN with ISNULL
        ' gives 0 for an item with no Stock rows. This query does not filter on IsActive, so
        ' soft-deleted items can still be loaded by id.
        Dim query As String = "SELECT i.*, ISNULL(s.TotalStock, 0) as CurrentStock FROM Items i LEFT JOIN (SELECT ItemID, SUM(CurrentStock) as TotalStock FROM Stock GROUP BY ItemID) s ON i.ItemID = s.ItemID WHERE i.ItemID = @Id AND i.UserID = @UserID"

        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@Id", id)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        item = New ItemWithStock() With {
                            .ItemID = Convert.ToInt32(reader("ItemID")),
                            .ItemName = reader("ItemName").ToString(),
                            .Packing = reader("Packing").ToString(),
                            .Company = reader("Company").ToString(),
                            .PurchaseRate = Convert.ToDecimal(reader("PurchaseRate")),
                            .SellingRate = Convert.ToDecimal(reader("SellingRate")),
                            .MRP = If(reader("MRP") IsNot DBNull.Value, CType(Convert.ToDecimal(reader("MRP")), Decimal?), Nothing),
                            .HSNCode = reader("HSNCode").ToString(),
                            .MinStockLevel = Convert.ToInt32(reader("MinStockLevel")),
                            .CurrentStock = Convert.ToInt32(reader("CurrentStock"))
                        }
                    End If
                End Using
            End Using
        End Using
        ' Nothing when the id is unknown or belongs to another user.
        Return item
    End Function
    ' This saves all fields of an item
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveItem(item As Item) As Object
        ' Saves an item by insert or update depending on ItemID; any exception comes back as a
        ' failure message rather than being thrown.
        Try
            Dim query As String
            Using connection As New SqlConnection(ConString)
                Using command As New SqlCommand()
                    command.Connection = connection
                    connection.Open()
                    ' ItemID 0 marks a new item; a new item is always created active and owned by
                    ' the current user.
                    If item.ItemID = 0 Then
                        query = "INSERT INTO Items (ItemName, Packing, Company, PurchaseRate, SellingRate, MRP, HSNCode, MinStockLevel, IsActive, UserID) VALUES (@Name, @Packing, @Company, @PRate, @SRate, @MRP, @HSN, @MinStock, 1, @UserID)"
                    Else
                        query = "UPDATE Items SET ItemName=@Name, Packing=@Packing, Company=@Company, PurchaseRate=@PRate, SellingRate=@SRate, MRP=@MRP, HSNCode=@HSN, MinStockLevel=@MinStock WHERE ItemID=@Id AND UserID = @UserID"
                        ' @Id is added only for the UPDATE, where the UserID filter also keeps the
                        ' change to the user's own items.
                        command.Parameters.AddWithValue("@Id", item.ItemID)
                    End If
                    command.CommandText = query

                    command.Parameters.AddWithValue("@Name", item.ItemName)
                    command.Parameters.AddWithValue("@Packing", GetValueOrDBNull(item.Packing))
                    command.Parameters.AddWithValue("@Company", GetValueOrDBNull(item.Company))
                    command.Parameters.AddWithValue("@PRate", item.PurchaseRate)
                    command.Parameters.AddWithValue("@SRate", item.SellingRate)
                    ' A missing MRP is sent as NULL instead of 0.
                    command.Parameters.AddWithValue("@MRP", GetValueOrDBNull(item.MRP))
                    command.Parameters.AddWithValue("@HSN", GetValueOrDBNull(item.HSNCode))
                    command.Parameters.AddWithValue("@MinStock", item.MinStockLevel)
                    ' @UserID serves both branches: the owner on insert and the ownership filter
                    ' on update.
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return New With {.success = True, .message = "Item saved successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "Error: " & ex.Message}
        End Try
    End Function

    ' This performs a "Soft Delete" by setting IsActive to 0
    <WebMethod(enableSession:=True)>
    Public Shared Function DeleteItem(id As Integer) As Object
        Try
            Using connection As New SqlConnection(ConString)
                ' An "UPDATE" query is used instead of "DELETE"
                Using command As New SqlCommand("UPDATE Items SET IsActive = 0 WHERE ItemID = @Id AND UserID = @UserID", connection)
                    ' Soft delete keeps the Items row, so past SaleItems and PurchaseItems still
                    ' join to it in invoices and reports, while active-only lists no longer show
                    ' the item.
                    command.Parameters.AddWithValue("@Id", id)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    connection.Open()
                    command.ExecuteNonQuery()
                End Using
            End Using
            ' The success message remains the same from the user's perspective
            Return New With {.success = True, .message = "Item deleted successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "An error occurred: " & ex.Message}
        End Try
    End Function
    ' --- END: Item Functions ---
    Public Class Supplier
        ''' <summary>
        ''' Supplier record as read and written by the supplier methods; the owner comes from the
        ''' session, not from this object.
        ''' </summary>
        Public Property SupplierID As Integer
        Public Property SupplierName As String
        Public Property Mobile As String
        Public Property Address As String
        Public Property GSTIN As String
        ' UserID can be set in the code behind and does not need to be a property here
    End Class

    ' --- START: Supplier Functions ---
    <WebMethod(enableSession:=True)>
    Public Shared Function GetSuppliers() As List(Of Supplier)
        ' Lists every supplier of the user by name; suppliers have no soft-delete flag, so all
        ' rows appear.
        Dim suppliers As New List(Of Supplier)()
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand("SELECT * FROM Suppliers WHERE UserID = @UserID ORDER BY SupplierName", connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        suppliers.Add(New Supplier() With {
                            .SupplierID = Convert.ToInt32(reader("SupplierID")),
                            .SupplierName = reader("SupplierName").ToString(),
                            .Mobile = reader("Mobile").ToString(),
                            .Address = reader("Address").ToString(),
                            .GSTIN = reader("GSTIN").ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return suppliers
    End Function

    ''' <summary>
    ''' Returns the supplier only if it belongs to the user, otherwise Nothing.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetSupplierById(Id As Integer) As Supplier
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand("SELECT * FROM Suppliers WHERE SupplierID = @Id AND UserID = @UserID", connection)
                command.Parameters.AddWithValue("@Id", Id)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        Return New Supplier() With {
                                .SupplierID = Convert.ToInt32(reader("SupplierID")),
                                .SupplierName = reader("SupplierName").ToString(),
                                .Mobile = reader("Mobile").ToString(),
                                .Address = reader("Address").ToString(),
                                .GSTIN = reader("GSTIN").ToString()
                            }
                    End If
                End Using
            End Using
        End Using
        ' Reached when no row matched the id and user.
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts when SupplierID is 0, otherwise updates the user's own supplier; blank optional
    ''' fields are stored as NULL.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveSupplier(supplier As Supplier) As Object
        Try
            Dim query As String
            Using connection As New SqlConnection(ConString)
                Using command As New SqlCommand()
                    command.Connection = connection
                    connection.Open()
                    If supplier.SupplierID = 0 Then
                        query = "INSERT INTO Suppliers (SupplierName, Mobile, Address, GSTIN, UserID) VALUES (@Name, @Mobile, @Address, @GSTIN, @UserID)"
                    Else
                        query = "UPDATE Suppliers SET SupplierName=@Name, Mobile=@Mobile, Address=@Address, GSTIN=@GSTIN WHERE SupplierID=@Id AND UserID = @UserID"
                        command.Parameters.AddWithValue("@Id", supplier.SupplierID)
                    End If
                    command.CommandText = query
                    command.Parameters.AddWithValue("@Name", supplier.SupplierName)
                    command.Parameters.AddWithValue("@Mobile", GetValueOrDBNull(supplier.Mobile))
                    command.Parameters.AddWithValue("@Address", GetValueOrDBNull(supplier.Address))
                    command.Parameters.AddWithValue("@GSTIN", GetValueOrDBNull(supplier.GSTIN))
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return New With {.success = True, .message = "Supplier saved successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Suppliers are removed with a hard DELETE, unlike items, customers and expenses.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function DeleteSupplier(Id As Integer) As Object
        Try
            Using connection As New SqlConnection(ConString)
                Using command As New SqlCommand("DELETE FROM Suppliers WHERE SupplierID = @Id AND UserID = @UserID", connection)
                    command.Parameters.AddWithValue("@Id", Id)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    connection.Open()
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return New With {.success = True, .message = "Supplier deleted successfully."}
        Catch ex As SqlException
            ' Any SqlException ends up here, a foreign key conflict or otherwise, and the message
            ' assumes the conflict case; this catch must stay above the general Exception catch,
            ' or it would never be reached.
            Return New With {.success = False, .message = "Could not delete supplier. It is likely used in a purchase record."}
        Catch ex As Exception
            Return New With {.success = False, .message = "An error occurred: " & ex.Message}
        End Try
    End Function
    ' --- END: Supplier Functions ---
    ' --- START: Customer Functions ---

    <WebMethod(enableSession:=True)>
    Public Shared Function GetCustomers() As List(Of Customer)
        ' Lists the user's active customers with full details, including balances.
        Dim customers As New List(Of Customer)()
        Using connection As New SqlConnection(ConString)
            ' SELECT * means the reads below rely on these column names.
            Using command As New SqlCommand("SELECT * FROM Customers WHERE IsActive = 1 AND UserID = @UserID ORDER BY CustomerName", connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        customers.Add(New Customer() _
                            With {
                             .CustomerID = Convert.ToInt32(reader("CustomerID")),
                             .CustomerName = reader("CustomerName").ToString(),
                             .Mobile = reader("Mobile").ToString(),
                             .Address = reader("Address").ToString(),
                             .CurrentBalance = Convert.ToDecimal(reader("CurrentBalance"))
                            })
                    End While
                End Using
            End Using
        End Using
        Return customers
    End Function

    ''' <summary>
    ''' Loads one customer by id for the user; this query does not filter on IsActive, so
    ''' soft-deleted customers are still returned. Nothing when there is no match.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetCustomerById(id As Integer) As Customer
        Dim customer As Customer = Nothing
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand("SELECT * FROM Customers WHERE CustomerID = @Id AND UserID = @UserID", connection)
                command.Parameters.AddWithValue("@Id", id)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        customer = New Customer() With {
                            .CustomerID = Convert.ToInt32(reader("CustomerID")),
                            .CustomerName = reader("CustomerName").ToString(),
                            .Mobile = reader("Mobile").ToString(),
                            .Address = reader("Address").ToString(),
                            .CurrentBalance = Convert.ToDecimal(reader("CurrentBalance"))
                        }
                    End If
                End Using
            End Using
        End Using
        Return customer
    End Function

    ''' <summary>
    ''' Inserts or updates a customer. CurrentBalance is never written here, so saving a profile
    ''' cannot change the balance; only sales, payments and sale deletions do.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveCustomer(customer As Customer) As Object
        Try
            Dim query As String
            ' The "Using" statement ensures the connection is properly closed.
            Using connection As New SqlConnection(ConString)
                ' It is also a best practice to use a "Using" statement for the command object.
                Using command As New SqlCommand()
                    command.Connection = connection
                    connection.Open()

                    ' If CustomerID is 0, it's a new customer, so we INSERT.
                    If customer.CustomerID = 0 Then
                        ' The new row's balance is left to the table's default; this code never
                        ' sets it.
                        query = "INSERT INTO Customers (CustomerName, Mobile, Address, UserID, IsActive) VALUES (@Name, @Mobile, @Address, @UserID, 1)"
                    Else
                        ' Otherwise, it's an existing customer, so we UPDATE.
                        query = "UPDATE Customers SET CustomerName=@Name, Mobile=@Mobile, Address=@Address WHERE CustomerID=@Id AND UserID = @UserID"
                        ' @Id exists only for the update, where UserID also restricts the change
                        ' to the user's own customers.
                        command.Parameters.AddWithValue("@Id", customer.CustomerID)
                    End If
                    command.CommandText = query

                    ' Add parameters common to both INSERT and UPDATE
                    command.Parameters.AddWithValue("@Name", customer.CustomerName)
                    command.Parameters.AddWithValue("@Mobile", GetValueOrDBNull(customer.Mobile))
                    command.Parameters.AddWithValue("@Address", GetValueOrDBNull(customer.Address))
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return New With {.success = True, .message = "Customer saved successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "Error: " & ex.Message}
        End Try
    End Function

    ' Soft-deletes a customer, but only when the account balance is zero
    <WebMethod(enableSession:=True)>
    Public Shared Function DeleteCustomer(customerId As Integer) As Object
        ' Soft-deletes a customer only when the balance is exactly zero, using one connection for
        ' the balance check and the update.
        Try
            Dim currentBalance As Decimal = 0
            ' --- Check if customer has outstanding balance ---
            Using connection As New SqlConnection(ConString)
                connection.Open()
                Using command As New SqlCommand("SELECT CurrentBalance FROM Customers WHERE CustomerID = @Id AND UserID = @UserID", connection)
                    command.Parameters.AddWithValue("@Id", customerId)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    ' ExecuteScalar returns Nothing when no row matches and DBNull when the
                    ' balance column is NULL; the check below treats both as "not found".
                    Dim result As Object = command.ExecuteScalar()

                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        currentBalance = Convert.ToDecimal(result)
                    Else
                        Return New With {.success = False, .message = "Customer not found."}
                    End If
                End Using

                ' Any nonzero balance blocks the delete, an amount owed or an advance alike.
                If currentBalance <> 0 Then
                    Return New With {.success = False, .message = "Cannot delete customer. The account balance is not zero."}
                End If

                ' --- Perform Soft Delete on Customer Profile ---
                Using command As New SqlCommand("UPDATE Customers SET IsActive = 0 WHERE CustomerID = @Id AND UserID = @UserID", connection)
                    ' The check and the update are separate statements outside a transaction.
                    command.Parameters.AddWithValue("@Id", customerId)
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    command.ExecuteNonQuery()
                End Using
            End Using

            Return New With {.success = True, .message = "Customer deleted successfully."}

        Catch ex As Exception
            Return New With {.success = False, .message = "An error occurred: " & ex.Message}
        End Try
    End Function
    ' --- END: Customer Functions ---



    ' --- START: Expenses Functions ---
    <WebMethod(enableSession:=True)>
    Public Shared Function SaveExpense(expense As Expense) As Object
        ' Adds a new expense for the user, always active; Description is NULL when blank. There is
        ' no update path, only insert here and soft delete above.
        Try
            Using connection As New SqlConnection(ConString)
                ' Parameters are added after the connection is opened; the order makes no
                ' difference because nothing runs until ExecuteNonQuery.
                Using command As New SqlCommand("INSERT INTO Expenses (UserID, ExpenseDate, Category, Amount, Description, IsActive) VALUES (@UserID, @Date, @Category, @Amount, @Desc, 1)", connection)
                    connection.Open()
                    command.Parameters.AddWithValue("@UserID", CurrentUserID)
                    command.Parameters.AddWithValue("@Date", expense.ExpenseDate)
                    command.Parameters.AddWithValue("@Category", expense.Category)
                    command.Parameters.AddWithValue("@Amount", expense.Amount)
                    command.Parameters.AddWithValue("@Desc", GetValueOrDBNull(expense.Description))
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return New With {.success = True, .message = "Expense saved successfully."}
        Catch ex As Exception
            Return New With {.success = False, .message = "Error: " & ex.Message}
        End Try
    End Function
    ' --- END: Expenses Functions ---


    ' --- START: Purchase Functions ---
    Public Class PurchaseInput
        ''' <summary>
        ''' A supplier bill as sent by the client; the total is not part of the input and is
        ''' computed from the lines.
        ''' </summary>
        Public Property SupplierID As Integer
        Public Property InvoiceNumber As String
        Public Property InvoiceDate As DateTime
        Public Property Items As List(Of PurchaseItemInput)
    End Class

    ''' <summary>
    ''' One purchase line. The ItemID and BatchNo pair identifies the Stock row that receives the
    ''' quantity.
    ''' </summary>
    Public Class PurchaseItemInput
        Public Property ItemID As Integer
        Public Property Quantity As Integer
        Public Property Rate As Decimal
        Public Property BatchNo As String
        Public Property ExpiryDate As DateTime?
    End Class

    ''' <summary>
    ''' Records a purchase in one transaction: checks the supplier is the user's, writes the
    ''' Purchases row, then for each line checks the item, writes a PurchaseItems row, and adds the
    ''' quantity to the batch, creating the batch if needed. Any failure rolls everything back.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function SavePurchase(purchase As PurchaseInput) As Object
        Using connection As New SqlConnection(ConString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    ' Example: lines of 10 × 25 and 4 × 12.5 give a total of 300, which is stored
                    ' as the purchase's TotalAmount.
                    Dim totalAmount As Decimal = purchase.Items.Sum(Function(i) CDec(i.Quantity) * i.Rate)
                    ' Read inside the Try, so an expired session here rolls back and returns a
                    ' failure object instead of throwing.
                    Dim userId As Integer = CurrentUserID

                    ' Rejects a supplier id that does not exist or belongs to another user before
                    ' anything is written.
                    Using supplierCheckCommand As New SqlCommand("SELECT COUNT(*) FROM Suppliers WHERE SupplierID = @SupplierID AND UserID = @UserID", connection, transaction)
                        supplierCheckCommand.Parameters.AddWithValue("@SupplierID", purchase.SupplierID)
                        supplierCheckCommand.Parameters.AddWithValue("@UserID", userId)
                        If Convert.ToInt32(supplierCheckCommand.ExecuteScalar()) = 0 Then
                            Throw New Exception($"Supplier ID {purchase.SupplierID} not found.")
                        End If
                    End Using

                    ' 1. Insert into Purchases table (parent) and get NewPurchaseID
                    Dim purchaseQuery As String = "INSERT INTO Purchases (SupplierID, InvoiceNumber, InvoiceDate, TotalAmount, UserID) OUTPUT INSERTED.PurchaseID VALUES (@SupplierID, @InvNo, @InvDate, @Total, @UserID);"
                    Dim newPurchaseId As Integer
                    Using purchaseCommand As New SqlCommand(purchaseQuery, connection, transaction)
                        purchaseCommand.Parameters.AddWithValue("@SupplierID", purchase.SupplierID)
                        purchaseCommand.Parameters.AddWithValue("@InvNo", purchase.InvoiceNumber)
                        purchaseCommand.Parameters.AddWithValue("@InvDate", purchase.InvoiceDate)
                        purchaseCommand.Parameters.AddWithValue("@Total", totalAmount)
                        purchaseCommand.Parameters.AddWithValue("@UserID", userId)
                        ' The new purchase id comes back through OUTPUT INSERTED and links every
                        ' PurchaseItems row below.
                        newPurchaseId = Convert.ToInt32(purchaseCommand.ExecuteScalar())
                    End Using

                    ' 2. Insert into PurchaseItems and Update/Insert into Stock
                    For Each item In purchase.Items
                        ' Checked per line inside the transaction; one foreign item aborts the
                        ' whole purchase.
                        Using itemCheckCommand As New SqlCommand("SELECT COUNT(*) FROM Items WHERE ItemID = @iId AND UserID = @UserID", connection, transaction)
                            itemCheckCommand.Parameters.AddWithValue("@iId", item.ItemID)
                            itemCheckCommand.Parameters.AddWithValue("@UserID", userId)
                            If Convert.ToInt32(itemCheckCommand.ExecuteScalar()) = 0 Then
                                Throw New Exception($"Item ID {item.ItemID} not found.")
                            End If
                        End Using

                        ' Insert into PurchaseItems
                        Dim itemQuery As String = "INSERT INTO PurchaseItems (PurchaseID, ItemID, BatchNo, ExpiryDate, Quantity, Rate) VALUES (@pId, @iId, @batch, @expiry, @qty, @rate)"
                        ' The line row keeps the batch, expiry, quantity and rate as bought;
                        ' DeletePurchase reads these back to reverse stock.
                        Using itemCommand As New SqlCommand(itemQuery, connection, transaction)
                            itemCommand.Parameters.AddWithValue("@pId", newPurchaseId)
                            itemCommand.Parameters.AddWithValue("@iId", item.ItemID)
                            itemCommand.Parameters.AddWithValue("@batch", item.BatchNo)
                            itemCommand.Parameters.AddWithValue("@expiry", GetValueOrDBNull(item.ExpiryDate))
                            itemCommand.Parameters.AddWithValue("@qty", item.Quantity)
                            itemCommand.Parameters.AddWithValue("@rate", item.Rate)
                            itemCommand.ExecuteNonQuery()
                        End Using

                        ' 3. Check if a stock entry for this item and batch already exists
                        Dim stockQuery As String = "SELECT StockID FROM Stock WHERE ItemID = @iId AND BatchNo = @batch"
                        ' A batch is found by item and batch number alone; if several Stock rows
                        ' match, ExecuteScalar takes the first.
                        Dim existingStockId As Object
                        Using stockCheckCommand As New SqlCommand(stockQuery, connection, transaction)
                            stockCheckCommand.Parameters.AddWithValue("@iId", item.ItemID)
                            stockCheckCommand.Parameters.AddWithValue("@batch", item.BatchNo)
                            existingStockId = stockCheckCommand.ExecuteScalar()
                        End Using

                        ' ExecuteScalar gives Nothing when no row matches, so both Nothing and
                        ' DBNull mean "create a new batch".
                        If existingStockId IsNot Nothing AndAlso Not DBNull.Value.Equals(existingStockId) Then
                            ' If stock exists, UPDATE it by adding the new quantity
                            Dim updateStockQuery As String = "UPDATE Stock SET CurrentStock = CurrentStock + @qty, ExpiryDate = @expiry WHERE StockID = @sId"
                            ' Quantity is added to what the batch holds, and the expiry is
                            ' replaced by this purchase's value, NULL included. Example: batch
                            ' holding 10 plus a purchase of 5 gives 15.
                            Using updateStockCommand As New SqlCommand(updateStockQuery, connection, transaction)
                                updateStockCommand.Parameters.AddWithValue("@qty", item.Quantity)
                                updateStockCommand.Parameters.AddWithValue("@expiry", GetValueOrDBNull(item.ExpiryDate))
                                updateStockCommand.Parameters.AddWithValue("@sId", Convert.ToInt32(existingStockId))
                                updateStockCommand.ExecuteNonQuery()
                            End Using
                        Else
                            ' If stock does not exist, INSERT a new record
                            Dim insertStockQuery As String = "INSERT INTO Stock (ItemID, BatchNo, ExpiryDate, CurrentStock) VALUES (@iId, @batch, @expiry, @qty)"
                            ' A new batch starts at the purchased quantity.
                            Using insertStockCommand As New SqlCommand(insertStockQuery, connection, transaction)
                                insertStockCommand.Parameters.AddWithValue("@iId", item.ItemID)
                                insertStockCommand.Parameters.AddWithValue("@batch", item.BatchNo)
                                insertStockCommand.Parameters.AddWithValue("@expiry", GetValueOrDBNull(item.ExpiryDate))
                                insertStockCommand.Parameters.AddWithValue("@qty", item.Quantity)
                                insertStockCommand.ExecuteNonQuery()
                            End Using
                        End If
                    Next

                    ' Commit only after every line has been written, so a partly saved purchase
                    ' never becomes visible.
                    transaction.Commit()
                    Return New With {.success = True, .message = "Purchase saved successfully!"}
                Catch ex As Exception
                    transaction.Rollback()
                    Return New With {.success = False, .message = "Error: " & ex.Message}
                End Try
            End Using
        End Using
    End Function
    ' --- END: Purchase Functions ---

    ' --- START: Report Functions ---
    Public Class StockItem
        ''' <summary>
        ''' One batch row for the stock and expiry reports, combining item details with the batch's
        ''' number, expiry and count.
        ''' </summary>
        Public Property ItemName As String
        Public Property Packing As String
        Public Property Company As String
        Public Property BatchNo As String
        ''' <summary>
        ''' Holds either the database date value or Nothing for a batch with no expiry.
        ''' </summary>
        Public Property ExpiryDate As Object ' Use Object to handle DBNull
        Public Property CurrentStock As Integer
        Public Property MinStockLevel As Integer
    End Class

    ' This function fetches live stock data, grouped by batch
    <WebMethod(enableSession:=True)>
    Public Shared Function GetStockReport() As List(Of StockItem)
        ' Lists every in-stock batch of the user's active items, sorted by item name and then by
        ' expiry date.
        Dim stockList As New List(Of StockItem)()

        ' This query joins Items and Stock, filters for in-stock items, and sorts them.
        Dim query As String = "SELECT i.ItemName, i.Packing, i.Company, i.MinStockLevel, s.BatchNo, s.ExpiryDate, s.CurrentStock " &
                          "FROM Stock s " &
                          "JOIN Items i ON s.ItemID = i.ItemID " &
                          "WHERE s.CurrentStock > 0 AND i.IsActive = 1 AND i.UserID = @UserID " &
                          "ORDER BY i.ItemName, s.ExpiryDate"

        ' Empty batches are excluded by CurrentStock > 0, so items that are fully sold out do not
        ' appear at all.
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        stockList.Add(New StockItem() With {
                        .ItemName = reader("ItemName").ToString(),
                        .Packing = reader("Packing").ToString(),
                        .Company = reader("Company").ToString(),
                        .MinStockLevel = Convert.ToInt32(reader("MinStockLevel")),
                        .BatchNo = reader("BatchNo").ToString(),
                        .ExpiryDate = If(reader("ExpiryDate") Is DBNull.Value, Nothing, reader("ExpiryDate")),
                        .CurrentStock = Convert.ToInt32(reader("CurrentStock"))
                    })
                    End While
                End Using
            End Using
        End Using

        Return stockList
    End Function

    ' --- Get Expiring Items Report ---
    <WebMethod(enableSession:=True)>
    Public Shared Function GetExpiringItems() As List(Of StockItem)
        ' Same row shape as the stock report, limited to in-stock batches expiring from now to 60
        ' days ahead, soonest first; the dashboard's expiring count uses the same window.
        Dim stockList As New List(Of StockItem)()

        ' This query is similar but filters by expiry date range
        Dim query As String = "SELECT i.ItemName, i.Packing, i.Company, i.MinStockLevel, s.BatchNo, s.ExpiryDate, s.CurrentStock " &
                          "FROM Stock s " &
                          "JOIN Items i ON s.ItemID = i.ItemID " &
                          "WHERE i.IsActive = 1 AND i.UserID = @UserID AND s.CurrentStock > 0 " &
                          "AND s.ExpiryDate BETWEEN GETDATE() AND DATEADD(day, 60, GETDATE()) " &
                          "ORDER BY s.ExpiryDate ASC"

        ' Batches with no expiry date never fall in the BETWEEN range, so they are never listed
        ' here.
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        stockList.Add(New StockItem() With {
                        .ItemName = reader("ItemName").ToString(),
                        .Packing = reader("Packing").ToString(),
                        .Company = reader("Company").ToString(),
                        .MinStockLevel = Convert.ToInt32(reader("MinStockLevel")),
                        .BatchNo = reader("BatchNo").ToString(),
                        .ExpiryDate = If(reader("ExpiryDate") Is DBNull.Value, Nothing, reader("ExpiryDate")),
                        .CurrentStock = Convert.ToInt32(reader("CurrentStock"))
                    })
                    End While
                End Using
            End Using
        End Using
        Return stockList
    End Function
    ' --- END: Get Expiring Items Report ---

    Public Class HistoryRecord
        ''' <summary>
        ''' Shared row shape for sale and purchase lists; ID is the SaleID or PurchaseID depending
        ''' on the list.
        ''' </summary>
        Public Property ID As Integer
        Public Property TransactionDate As DateTime
        Public Property PartyName As String
        ''' <summary>
        ''' Holds the supplier's invoice number for purchases, but the customer's mobile number for
        ''' sales.
        ''' </summary>
        Public Property InvoiceNum As String
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' All sales of the user, newest first, with no date limit.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetSalesHistory() As List(Of HistoryRecord)
        Dim history As New List(Of HistoryRecord)()
        ' GrandTotal is the amount after discount.
        Dim query As String = "SELECT SaleID, SaleDate, CustomerName, CustomerMobile, GrandTotal FROM Sales WHERE UserID = @UserID ORDER BY SaleDate DESC"
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        history.Add(New HistoryRecord() With {
                            .ID = Convert.ToInt32(reader("SaleID")),
                            .TransactionDate = Convert.ToDateTime(reader("SaleDate")),
                            .PartyName = reader("CustomerName").ToString(),
                            .InvoiceNum = reader("CustomerMobile").ToString(),
                            .Amount = Convert.ToDecimal(reader("GrandTotal"))
                        })
                    End While
                End Using
            End Using
        End Using
        Return history
    End Function

    ''' <summary>
    ''' All purchases of the user, newest first, with the supplier name joined in.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetPurchaseHistory() As List(Of HistoryRecord)
        Dim history As New List(Of HistoryRecord)()
        ' The inner join drops a purchase whose supplier row no longer exists.
        Dim query As String = "SELECT p.PurchaseID, p.InvoiceDate, s.SupplierName, p.InvoiceNumber, p.TotalAmount FROM Purchases p JOIN Suppliers s ON p.SupplierID = s.SupplierID WHERE p.UserID = @UserID ORDER BY p.InvoiceDate DESC"
        Using connection As New SqlConnection(ConString)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@UserID", CurrentUserID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        history.Add(New HistoryRecord() With {
                            .ID = Convert.ToInt32(reader("PurchaseID")),
                            .TransactionDate = Convert.ToDateTime(reader("InvoiceDate")),
                            .PartyName = reader("SupplierName").ToString(),
                            .InvoiceNum = reader("InvoiceNumber").ToString(),
                            .Amount = Convert.ToDecimal(reader("TotalAmount"))
                        })
                    End While
                End Using
            End Using
        End Using
        Return history
    End Function
    ''' <summary>
    ''' Printable invoice returned both when a sale is created and when one is reprinted.
    ''' </summary>
    Public Class SaleInvoice
        Public Property SaleID As Integer
        Public Property CustomerName As String
        Public Property CustomerMobile As String
        Public Property SaleDate As DateTime
        Public Property SubTotal As Decimal
        Public Property DiscountAmount As Decimal
        Public Property GrandTotal As Decimal
        Public Property Items As List(Of SaleInvoiceItem)
        ''' <summary>
        ''' A ready-to-use PNG data URI of the UPI payment code for GrandTotal.
        ''' </summary>
        Public Property PaymentQRCodeBase64 As String
    End Class

    ''' <summary>
    ''' A batch row loaded during SaveSale: the stock ID to decrement, the batch number and rate for
    ''' the SaleItems row, and the item details for the invoice line.
    ''' </summary>
    Public Class AvailableBatchInfo
        Public Property StockID As Integer
        Public Property BatchNo As String
        Public Property CurrentStock As Integer
        Public Property PurchaseRate As Decimal
        Public Property ItemName As String
        Public Property Packing As String
        Public Property HSNCode As String
    End Class

    ''' <summary>
    ''' One printed invoice line; Amount is Quantity × Rate before any discount.
    ''' </summary>
    Public Class SaleInvoiceItem
        Public Property ItemName As String
        Public Property Packing As String
        Public Property HSNCode As String
        Public Property Quantity As Integer
        Public Property Rate As Decimal
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' Rebuilds the invoice for an existing sale: reads the header, merges the per-batch SaleItems
    ''' rows back into one line per item, and regenerates the payment QR code from the stored grand
    ''' total. Returns Nothing if the sale is not the user's.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetSaleDetailsForInvoice(saleId As Integer) As SaleInvoice
        Dim invoice As New SaleInvoice()
        Dim userId As Integer = CurrentUserID

        Using connection As New SqlConnection(ConString)
            connection.Open()

            ' Step 1: Get all parent details from the Sales table
            Using saleCommand As New SqlCommand("SELECT * FROM Sales WHERE SaleID = @Id AND UserID = @UserID", connection)
                saleCommand.Parameters.AddWithValue("@Id", saleId)
                saleCommand.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = saleCommand.ExecuteReader()
                    ' Reading the header first also serves as the ownership check, since the query
                    ' filters on UserID.
                    If reader.Read() Then
                        ' The id is taken from the argument; the WHERE clause guarantees it
                        ' matches the row.
                        invoice.SaleID = saleId
                        invoice.CustomerName = reader("CustomerName").ToString()
                        invoice.CustomerMobile = reader("CustomerMobile").ToString()
                        invoice.SaleDate = Convert.ToDateTime(reader("SaleDate"))
                        invoice.SubTotal = Convert.ToDecimal(reader("SubTotal"))
                        invoice.DiscountAmount = Convert.ToDecimal(reader("DiscountAmount"))
                        invoice.GrandTotal = Convert.ToDecimal(reader("GrandTotal"))
                        invoice.Items = New List(Of SaleInvoiceItem)()
                    Else
                        ' If no parent sale is found, exit the function
                        Return Nothing
                    End If
                End Using
            End Using

            ' Step 2: Get and AGGREGATE all associated items
            Dim itemsQuery As String = "SELECT i.ItemName, i.Packing, i.HSNCode, si.Quantity, si.SellingRate FROM SaleItems si JOIN Items i ON si.ItemID = i.ItemID WHERE si.SaleID = @Id AND i.UserID = @UserID"
            ' Returns one row per batch used by the sale; the join on Items also restricts rows to
            ' the user's items.
            Using itemsCommand As New SqlCommand(itemsQuery, connection)
                itemsCommand.Parameters.AddWithValue("@Id", saleId)
                itemsCommand.Parameters.AddWithValue("@UserID", userId)
                Using reader As SqlDataReader = itemsCommand.ExecuteReader()
                    ' Use a temporary dictionary to aggregate items by name
                    Dim aggregatedItems As New Dictionary(Of String, SaleInvoiceItem)()

                    ' Rows are merged by item name, so lines of different items that share a name,
                    ' or lines of one item at different rates, merge into a single line.
                    While reader.Read()
                        Dim currentItemName As String = reader("ItemName").ToString()

                        ' A repeated name adds only the quantity; packing, HSN code and rate stay
                        ' as read from the first row.
                        If aggregatedItems.ContainsKey(currentItemName) Then
                            ' If item already exists in the dictionary, add the new quantity
                            aggregatedItems(currentItemName).Quantity += Convert.ToInt32(reader("Quantity"))
                        Else
                            ' If it's a new item, add it to the dictionary
                            Dim newItem As New SaleInvoiceItem() With {
                            .ItemName = currentItemName,
                            .Packing = reader("Packing").ToString(),
                            .HSNCode = reader("HSNCode").ToString(),
                            .Quantity = Convert.ToInt32(reader("Quantity")),
                            .Rate = Convert.ToDecimal(reader("SellingRate"))
                        }
                            aggregatedItems.Add(currentItemName, newItem)
                        End If
                    End While

                    ' After the loop, recalculate amounts and populate the final list
                    For Each kvp In aggregatedItems
                        ' Example: batch rows of 5 and 2 at rate 40 merge into one line of
                        ' quantity 7 with amount 280.
                        Dim item As SaleInvoiceItem = kvp.Value
                        item.Amount = CDec(item.Quantity) * item.Rate ' Recalculate amount based on total quantity
                        invoice.Items.Add(item)
                    Next
                End Using
            End Using
        End Using

        ' --- GENERATE FINAL PAYMENT QR CODE ---
        Dim shop As ShopSettings = GetShopSettings()
        ' GetShopSettings returns "" for missing values, so IsNullOrEmpty covers both a missing
        ' row and a NULL column. It opens a separate connection and reads the session again.
        Dim shopUpiId As String = If(String.IsNullOrEmpty(shop.UPI_ID), "your-upi-id@okaxis", shop.UPI_ID)
        Dim shopName As String = If(String.IsNullOrEmpty(shop.ShopName), "AgroNest", shop.ShopName)
        ' Same payment string format as in SaveSale, so a reprinted code matches the one given at
        ' sale time for the same grand total and bill number.
        Dim upiPaymentString As String = $"upi://pay?pa={shopUpiId}&pn={Uri.EscapeDataString(shopName)}&am={invoice.GrandTotal.ToString("F2")}&cu=INR&tn=BillNo{invoice.SaleID}"

        Dim qrGenerator As New QRCodeGenerator()
        Dim qrCodeData = qrGenerator.CreateQrCode(upiPaymentString, QRCodeGenerator.ECCLevel.Q)
        Dim pngQrCode = New PngByteQRCode(qrCodeData)
        Dim qrCodeAsBytes As Byte() = pngQrCode.GetGraphic(5, True)
        invoice.PaymentQRCodeBase64 = "data:image/png;base64," & Convert.ToBase64String(qrCodeAsBytes)

        Return invoice
    End Function
    ''' <summary>
    ''' Deletes a sale of the user together with its credit charge: the customer balance is reduced
    ''' by the linked ledger amount, that ledger row is removed, then the sale is deleted, all in
    ''' one transaction. Stock taken by the sale is not restored, as the success message says.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function DeleteSale(saleId As Integer) As Object
        Using connection As New SqlConnection(ConString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    Dim saleExists As Object = Nothing
                    ' Verify the sale belongs to the user before deleting
                    Using verifyCmd As New SqlCommand("SELECT 1 FROM Sales WHERE SaleID = @Id AND UserID = @UserID", connection, transaction)
                        verifyCmd.Parameters.AddWithValue("@Id", saleId)
                        verifyCmd.Parameters.AddWithValue("@UserID", CurrentUserID)
                        saleExists = verifyCmd.ExecuteScalar()
                    End Using

                    ' Returning here leaves the transaction uncommitted; disposing it at the end
                    ' of the Using rolls it back, and nothing was written anyway.
                    If saleExists Is Nothing Then
                        Return New With {.success = False, .message = "You do not have permission to delete this sale."}
                    End If

                    ' Take a credit sale's charge off the customer's balance and ledger.
                    Using reverseCmd As New SqlCommand("UPDATE Customers SET CurrentBalance = CurrentBalance - ct.Amount FROM CustomerTransactions ct WHERE ct.CustomerID = Customers.CustomerID AND ct.SaleID = @Id; DELETE FROM CustomerTransactions WHERE SaleID = @Id", connection, transaction)
                        ' UPDATE ... FROM joins each customer to ledger rows carrying this SaleID
                        ' and subtracts their amount, then the second statement deletes those
                        ' rows. A cash sale has no such rows, so both statements change nothing.
                        ' Example: a credit sale of 120 on a balance of 300 leaves 180.
                        reverseCmd.Parameters.AddWithValue("@Id", saleId)
                        reverseCmd.ExecuteNonQuery()
                    End Using

                    ' Simply delete the parent sale record. SaleItems will be deleted by cascade.
                    Using deleteSaleCmd As New SqlCommand("DELETE FROM Sales WHERE SaleID = @Id", connection, transaction)
                        deleteSaleCmd.Parameters.AddWithValue("@Id", saleId)
                        deleteSaleCmd.ExecuteNonQuery()
                    End Using

                    ' The ledger reversal and the sale delete commit together, so the balance is
                    ' never reduced for a sale that still exists.
                    transaction.Commit()
                    Return New With {.success = True, .message = "Sale deleted successfully. Please note: The stock has NOT been changed."}

                Catch ex As Exception
                    transaction.Rollback()
                    Return New With {.success = False, .message = "Error deleting sale: " & ex.Message}
                End Try
            End Using
        End Using
    End Function

    ' --- START: Purchase Details Popup ---
    Public Class PurchaseDetailItem
        Public Property ItemName As String
        Public Property BatchNo As String
        Public Property ExpiryDate As DateTime?
        Public Property Quantity As Integer
        Public Property Rate As Decimal
    End Class

    Public Class PurchaseDetail
        Public Property SupplierName As String
        Public Property InvoiceNumber As String
        Public Property InvoiceDate As DateTime
        Public Property TotalAmount As Decimal
        Public Property Items As List(Of PurchaseDetailItem)
    End Class

    ''' <summary>
    ''' Loads one purchase with its supplier name and lines for a details popup; Nothing when the
    ''' purchase is not the user's.
    ''' </summary>
    <WebMethod(enableSession:=True)>
    Public Shared Function GetPurchaseDetails(purchaseId As Integer) As PurchaseDetail
        ' Items is created only once the header is found, so a non-null result always has a list.
        Dim detail As New PurchaseDetail
        Using connection As New SqlConnection(ConString)
            connection.Open()
            ' Get parent details
            Dim parentQuery As String = "SELECT p.InvoiceNumber, p.InvoiceDate, p.TotalAmount, s.SupplierName FROM Purchases p " & _
                                    "JOIN Suppliers s ON p.SupplierID = s.SupplierID WHERE p.PurchaseID = @Id AND p.UserID = @UserID"
            Using parentCmd As New SqlCommand(parentQuery, connection)
                parentCmd.Parameters.AddWithValue("@Id", purchaseId)
                parentCmd.Parameters.AddWithValue("@UserID", CurrentUserID)
                Using reader As SqlDataReader = parentCmd.ExecuteReader()
                    If reader.Read() Then
                        detail.InvoiceNumber = reader("InvoiceNumber").ToString()
                        detail.InvoiceDate = Convert.ToDateTime(reader("InvoiceDate"))
                        detail.TotalAmount = Convert.ToDecimal(reader("TotalAmount"))
                        detail.SupplierName = reader("SupplierName").ToString()
                        detail.Items = New List(Of PurchaseDetailItem)()
                    Else
                        ' Returning before the lines query keeps a foreign or unknown purchase
                        ' from showing any lines.
                        Return Nothing
                    End If
                End Using
            End Using

            ' Get child items
            Dim itemsQuery As String = "SELECT i.ItemName, pi.BatchNo, pi.ExpiryDate, pi.Quantity, pi.Rate FROM PurchaseItems pi " & _
                                    "JOIN Items i ON pi.ItemID = i.ItemID WHERE pi.PurchaseID = @Id AND i.UserID = @UserID"
            Using itemsCmd As New SqlCommand(itemsQuery, connection)
                itemsCmd.Parameters.AddWithValue("@Id", purchaseId)
                itemsCmd.Parameters.AddWithValue("@UserID", CurrentUserID)
                Using reader As SqlDataReader = itemsCmd.ExecuteReader()
                    While reader.Read()
                        ' A NULL expiry becomes Nothing through the nullable cast; the If needs
                        ' the explicit DateTime? so both branches share that type.
                        detail.Items.Add(New PurchaseDetailItem() With {
                .ItemName = reader("ItemName").ToString(),
                .BatchNo = reader("BatchNo").ToString(),
                .ExpiryDate = If(reader("ExpiryDate") Is DBNull.Value, Nothing, CType(Convert.ToDateTime(reader("ExpiryDate")), DateTime?)),
                .Quantity = Convert.ToInt32(reader("Quantity")),
                .Rate = Convert.ToDecimal(reader("Rate"))
            })
                    End While
                End Using
            End Using
        End Using
        Return detail
    End Function
    ' --- END: Purchase Details Popup ---

    ' --- START: Delete Purchase Function ---
    <WebMethod(enableSession:=True)>
    Public Shared Function DeletePurchase(purchaseId As Integer) As Object
        ' Deletes a purchase and takes its quantities back out of stock, but only when no sale has
        ' used any of its batches; all steps share one transaction.
        Using connection As New SqlConnection(ConString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    ' Verify the purchase belongs to the user
                    Dim purchaseExists As Object = Nothing
                    Using verifyCmd As New SqlCommand("SELECT 1 FROM Purchases WHERE PurchaseID = @Id AND UserID = @UserID", connection, transaction)
                        verifyCmd.Parameters.AddWithValue("@Id", purchaseId)
                        verifyCmd.Parameters.AddWithValue("@UserID", CurrentUserID)
                        purchaseExists = verifyCmd.ExecuteScalar()
                    End Using

                    ' As in DeleteSale, returning here disposes the uncommitted transaction, which
                    ' rolls it back.
                    If purchaseExists Is Nothing Then
                        Return New With {.success = False, .message = "You do not have permission to delete this purchase."}
                    End If

                    ' CRITICAL CHECK: Check if any items from this purchase have already been sold.
                    Dim saleCheckQuery As String = "SELECT COUNT(*) FROM SaleItems si " &
                                               "JOIN PurchaseItems pi ON si.ItemID = pi.ItemID AND si.BatchNo = pi.BatchNo " &
                                               "WHERE pi.PurchaseID = @Id"
                    ' Counts sale rows of any sale whose item and batch match any line of this
                    ' purchase, so a batch that also received stock from another purchase and was
                    ' sold from blocks this delete too.
                    Dim saleCount As Integer
                    Using saleCheckCmd As New SqlCommand(saleCheckQuery, connection, transaction)
                        saleCheckCmd.Parameters.AddWithValue("@Id", purchaseId)
                        saleCount = Convert.ToInt32(saleCheckCmd.ExecuteScalar())
                    End Using

                    If saleCount > 0 Then
                        Return New With {.success = False, .message = "Cannot delete purchase. Some items from this purchase have already been sold."}
                    End If

                    ' If checks pass, proceed with deletion and stock reversal
                    ' 1. Get items to reverse stock for
                    Dim itemsToReverse As New List(Of Tuple(Of Integer, String, Integer)) ' ItemID, BatchNo, Quantity
                    ' The lines are read into a list first so the reader is closed before the
                    ' stock updates run on the same connection.
                    Using itemCmd As New SqlCommand("SELECT ItemID, BatchNo, Quantity FROM PurchaseItems WHERE PurchaseID = @Id", connection, transaction)
                        itemCmd.Parameters.AddWithValue("@Id", purchaseId)
                        Using reader As SqlDataReader = itemCmd.ExecuteReader()
                            While reader.Read()
                                itemsToReverse.Add(Tuple.Create(reader.GetInt32(0), reader.GetString(1), reader.GetInt32(2)))
                            End While
                        End Using
                    End Using

                    ' 2. Reverse the stock quantities
                    For Each item In itemsToReverse
                        ' Subtracts the purchased quantity from every Stock row with this item and
                        ' batch. Example: a batch holding 15 after a purchase of 5 drops back to
                        ' 10.
                        Using stockCmd As New SqlCommand("UPDATE Stock SET CurrentStock = CurrentStock - @Qty WHERE ItemID = @ItemId AND BatchNo = @BatchNo", connection, transaction)
                            stockCmd.Parameters.AddWithValue("@Qty", item.Item3)
                            stockCmd.Parameters.AddWithValue("@ItemId", item.Item1)
                            stockCmd.Parameters.AddWithValue("@BatchNo", item.Item2)
                            stockCmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' 3. Delete the child items
                    Using deleteItemsCmd As New SqlCommand("DELETE FROM PurchaseItems WHERE PurchaseID = @Id", connection, transaction)
                        ' Child rows go before the parent, so a foreign key from PurchaseItems to
                        ' Purchases is not violated.
                        deleteItemsCmd.Parameters.AddWithValue("@Id", purchaseId)
                        deleteItemsCmd.ExecuteNonQuery()
                    End Using

                    ' 4. Delete the parent purchase record
                    Using deletePurchaseCmd As New SqlCommand("DELETE FROM Purchases WHERE PurchaseID = @Id", connection, transaction)
                        deletePurchaseCmd.Parameters.AddWithValue("@Id", purchaseId)
                        deletePurchaseCmd.ExecuteNonQuery()
                    End Using

                    ' The stock reversal and both deletes commit together or not at all.
                    transaction.Commit()
                    Return New With {.success = True, .message = "Purchase deleted successfully and stock has been reversed."}
                Catch ex As Exception
                    transaction.Rollback()
                    Return New With {.success = False, .message = "Error deleting purchase: " & ex.Message}
                End Try
            End Using
        End Using
    End Function
    ' --- END: Delete Purchase Function ---
    Public Class SaleInput
        ''' <summary>
        ''' Set for credit sales; SaveSale posts to a customer's ledger only when this has a value
        ''' and IsCreditSale is true.
        ''' </summary>
        Public Property CustomerID As Integer?
        Public Property IsCreditSale As Boolean

        Public Property CustomerName As String
        Public Property CustomerMobile As String
        Public Property SaleDate As DateTime
        Public Property Items As List(Of SaleItemInput)
        ''' <summary>
        ''' Subtracted from the computed subtotal to give the grand total; it applies to the whole
        ''' bill, not to single lines.
        ''' </summary>
        Public Property DiscountAmount As Decimal
    End Class

    ''' <summary>
    ''' One line of a sale as submitted; the same ItemID may appear on several lines, and SaveSale
    ''' then takes stock for each line in turn.
    ''' </summary>
    Public Class SaleItemInput
        Public Property ItemID As Integer
        Public Property Quantity As Integer
        Public Property Rate As Decimal
    End Class


End Class
