-- AgroNest database (SQL Server). The SQL Server stand-in (stubs/SqlServer) runs it on an empty database.
CREATE TABLE Users (
    UserID INT IDENTITY(1,1) PRIMARY KEY,
    FullName NVARCHAR(100) NOT NULL,
    Username NVARCHAR(50) NOT NULL,
    Email NVARCHAR(100) NOT NULL,
    PasswordHash NVARCHAR(MAX) NOT NULL,
    PasswordResetToken NVARCHAR(100) NULL,
    ResetTokenExpiry DATETIME NULL
);
GO
CREATE TABLE ShopSettings (
    UserID INT PRIMARY KEY,
    ShopName NVARCHAR(200) NULL,
    Address NVARCHAR(500) NULL,
    Phone NVARCHAR(50) NULL,
    Email NVARCHAR(100) NULL,
    GSTIN NVARCHAR(50) NULL,
    UPI_ID NVARCHAR(100) NULL,
    ThemeImageURL NVARCHAR(MAX) NULL
);
GO
CREATE TABLE Items (
    ItemID INT IDENTITY(1,1) PRIMARY KEY,
    ItemName NVARCHAR(200) NOT NULL,
    Packing NVARCHAR(100) NULL,
    Company NVARCHAR(200) NULL,
    PurchaseRate DECIMAL(18,2) NOT NULL,
    SellingRate DECIMAL(18,2) NOT NULL,
    MRP DECIMAL(18,2) NULL,
    HSNCode NVARCHAR(50) NULL,
    MinStockLevel INT NOT NULL,
    IsActive BIT NOT NULL DEFAULT 1,
    UserID INT NOT NULL
);
GO
CREATE TABLE Stock (
    StockID INT IDENTITY(1,1) PRIMARY KEY,
    ItemID INT NOT NULL REFERENCES Items(ItemID),
    BatchNo NVARCHAR(100) NOT NULL,
    ExpiryDate DATE NULL,
    CurrentStock INT NOT NULL
);
GO
CREATE TABLE Suppliers (
    SupplierID INT IDENTITY(1,1) PRIMARY KEY,
    SupplierName NVARCHAR(200) NOT NULL,
    Mobile NVARCHAR(50) NULL,
    Address NVARCHAR(500) NULL,
    GSTIN NVARCHAR(50) NULL,
    UserID INT NOT NULL
);
GO
CREATE TABLE Customers (
    CustomerID INT IDENTITY(1,1) PRIMARY KEY,
    CustomerName NVARCHAR(200) NOT NULL,
    Mobile NVARCHAR(50) NULL,
    Address NVARCHAR(500) NULL,
    CurrentBalance DECIMAL(18,2) NOT NULL DEFAULT 0,
    IsActive BIT NOT NULL DEFAULT 1,
    UserID INT NOT NULL
);
GO
CREATE TABLE CustomerTransactions (
    TransactionID INT IDENTITY(1,1) PRIMARY KEY,
    CustomerID INT NOT NULL REFERENCES Customers(CustomerID),
    TransactionDate DATETIME NOT NULL,
    TransactionType NVARCHAR(20) NOT NULL,
    Amount DECIMAL(18,2) NOT NULL,
    SaleID INT NULL,
    Remarks NVARCHAR(500) NULL
);
GO
CREATE TABLE Expenses (
    ExpenseID INT IDENTITY(1,1) PRIMARY KEY,
    UserID INT NOT NULL,
    ExpenseDate DATE NOT NULL,
    Category NVARCHAR(100) NOT NULL,
    Amount DECIMAL(18,2) NOT NULL,
    Description NVARCHAR(500) NULL,
    IsActive BIT NOT NULL DEFAULT 1
);
GO
CREATE TABLE Purchases (
    PurchaseID INT IDENTITY(1,1) PRIMARY KEY,
    SupplierID INT NOT NULL REFERENCES Suppliers(SupplierID),
    InvoiceNumber NVARCHAR(100) NULL,
    InvoiceDate DATE NOT NULL,
    TotalAmount DECIMAL(18,2) NOT NULL,
    UserID INT NOT NULL
);
GO
CREATE TABLE PurchaseItems (
    PurchaseItemID INT IDENTITY(1,1) PRIMARY KEY,
    PurchaseID INT NOT NULL REFERENCES Purchases(PurchaseID),
    ItemID INT NOT NULL REFERENCES Items(ItemID),
    BatchNo NVARCHAR(100) NOT NULL,
    ExpiryDate DATE NULL,
    Quantity INT NOT NULL,
    Rate DECIMAL(18,2) NOT NULL
);
GO
CREATE TABLE Sales (
    SaleID INT IDENTITY(1,1) PRIMARY KEY,
    CustomerName NVARCHAR(200) NULL,
    CustomerMobile NVARCHAR(50) NULL,
    SaleDate DATETIME NOT NULL,
    SubTotal DECIMAL(18,2) NOT NULL,
    DiscountAmount DECIMAL(18,2) NOT NULL,
    GrandTotal DECIMAL(18,2) NOT NULL,
    UserID INT NOT NULL
);
GO
CREATE TABLE SaleItems (
    SaleItemID INT IDENTITY(1,1) PRIMARY KEY,
    SaleID INT NOT NULL REFERENCES Sales(SaleID) ON DELETE CASCADE,
    ItemID INT NOT NULL REFERENCES Items(ItemID),
    BatchNo NVARCHAR(100) NULL,
    Quantity INT NOT NULL,
    SellingRate DECIMAL(18,2) NOT NULL,
    PurchaseRateAtSale DECIMAL(18,2) NOT NULL
);
GO
