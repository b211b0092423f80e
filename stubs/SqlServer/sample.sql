-- Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
-- The sample database that the stand-in creates at start, run through its own T-SQL engine batch by batch.
CREATE DATABASE SqlDocSample
GO
USE SqlDocSample
GO
CREATE SCHEMA Sales AUTHORIZATION dbo
GO
CREATE XML SCHEMA COLLECTION Sales.OrderNotes AS N'<xsd:schema xmlns:xsd="http://www.w3.org/2001/XMLSchema" targetNamespace="urn:sqldoc:order-notes">
    <xsd:element name="note" type="xsd:string" />
</xsd:schema>'
GO
CREATE TABLE dbo.Customers (
    CustomerID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_Customers PRIMARY KEY CLUSTERED,
    CustomerCode nchar(8) NOT NULL CONSTRAINT UQ_Customers_CustomerCode UNIQUE,
    Name nvarchar(100) NOT NULL,
    Email nvarchar(255) NULL,
    City nvarchar(60) NULL,
    Country nvarchar(60) NOT NULL CONSTRAINT DF_Customers_Country DEFAULT (N'Germany'),
    CreatedAt datetime NOT NULL CONSTRAINT DF_Customers_CreatedAt DEFAULT (getdate())
)
GO
CREATE TABLE dbo.Products (
    ProductID int IDENTITY(1,1) NOT NULL,
    Name nvarchar(100) NOT NULL,
    UnitPrice decimal(10,2) NOT NULL CONSTRAINT DF_Products_UnitPrice DEFAULT ((0)),
    Discontinued bit NOT NULL DEFAULT ((0)),
    CONSTRAINT PK_Products PRIMARY KEY CLUSTERED (ProductID),
    CONSTRAINT CK_Products_UnitPrice CHECK (UnitPrice >= 0)
)
GO
CREATE TABLE Sales.Orders (
    OrderID int IDENTITY(1000,1) NOT NULL CONSTRAINT PK_Orders PRIMARY KEY,
    CustomerID int NOT NULL CONSTRAINT FK_Orders_Customers REFERENCES dbo.Customers (CustomerID),
    OrderDate datetime NOT NULL CONSTRAINT DF_Orders_OrderDate DEFAULT (getdate()),
    Status char(1) NOT NULL CONSTRAINT DF_Orders_Status DEFAULT ('N'),
    Comment nvarchar(max) NULL,
    Notes xml(Sales.OrderNotes) NULL
)
GO
CREATE TABLE Sales.OrderLines (
    OrderLineID int IDENTITY(1,1) NOT NULL,
    OrderID int NOT NULL,
    ProductID int NOT NULL,
    Quantity smallint NOT NULL,
    UnitPrice decimal(10,2) NOT NULL,
    CONSTRAINT PK_OrderLines PRIMARY KEY CLUSTERED (OrderLineID),
    CONSTRAINT FK_OrderLines_Orders FOREIGN KEY (OrderID) REFERENCES Sales.Orders (OrderID) ON DELETE CASCADE,
    CONSTRAINT FK_OrderLines_Products FOREIGN KEY (ProductID) REFERENCES dbo.Products (ProductID),
    CONSTRAINT CK_OrderLines_Quantity CHECK (Quantity > 0)
)
GO
ALTER TABLE Sales.Orders ADD CONSTRAINT CK_Orders_Status CHECK (Status IN ('N', 'P', 'S', 'C'))
GO
CREATE NONCLUSTERED INDEX IX_Orders_CustomerID ON Sales.Orders (CustomerID, OrderDate DESC)
GO
CREATE UNIQUE NONCLUSTERED INDEX IX_Products_Name ON dbo.Products (Name)
GO
CREATE VIEW dbo.vCustomerOrders
AS
SELECT c.CustomerID, c.Name AS CustomerName, o.OrderID, o.OrderDate, o.Status
FROM dbo.Customers AS c
INNER JOIN Sales.Orders AS o ON o.CustomerID = c.CustomerID
GO
CREATE VIEW Sales.vOrderTotals
AS
SELECT o.OrderID, o.CustomerID, COUNT(l.OrderLineID) AS LineCount,
       SUM(l.Quantity * l.UnitPrice) AS OrderTotal
FROM Sales.Orders AS o
LEFT JOIN Sales.OrderLines AS l ON l.OrderID = o.OrderID
GROUP BY o.OrderID, o.CustomerID
GO
CREATE FUNCTION dbo.fnOrderTotal (@OrderID int)
RETURNS decimal(12,2)
AS
BEGIN
    DECLARE @total decimal(12,2)
    SELECT @total = SUM(Quantity * UnitPrice) FROM Sales.OrderLines WHERE OrderID = @OrderID
    RETURN ISNULL(@total, 0)
END
GO
CREATE FUNCTION dbo.fnCustomerOrders (@CustomerID int)
RETURNS TABLE
AS
RETURN
(
    SELECT OrderID, OrderDate, Status
    FROM Sales.Orders
    WHERE CustomerID = @CustomerID
)
GO
CREATE PROCEDURE dbo.GetCustomerOrders
    @CustomerID int,
    @Status char(1) = NULL
AS
/****** The customer's orders, oldest first ******/
BEGIN
    SET NOCOUNT ON
    SELECT o.OrderID, o.OrderDate, o.Status, dbo.fnOrderTotal(o.OrderID) AS OrderTotal
    FROM Sales.Orders AS o
    WHERE o.CustomerID = @CustomerID
      AND (@Status IS NULL OR o.Status = @Status)
    ORDER BY o.OrderDate
END
GO
CREATE PROCEDURE Sales.AddOrder
    @CustomerID int,
    @Comment nvarchar(max) = NULL,
    @OrderID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM dbo.Customers WHERE CustomerID = @CustomerID)
    BEGIN
        RAISERROR ('Customer %d does not exist.', 16, 1, @CustomerID)
        RETURN 1
    END
    INSERT INTO Sales.Orders (CustomerID, Comment) VALUES (@CustomerID, @Comment)
    SET @OrderID = SCOPE_IDENTITY()
    RETURN 0
END
GO
CREATE TRIGGER Sales.trgOrderLines_CheckPrice
ON Sales.OrderLines
AFTER INSERT, UPDATE
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM inserted WHERE UnitPrice < 0)
    BEGIN
        RAISERROR ('Unit price must not be negative.', 16, 1)
        ROLLBACK TRANSACTION
    END
END
GO
CREATE TRIGGER trgNoTableDrop
ON DATABASE
FOR DROP_TABLE
AS
    PRINT 'Tables cannot be dropped in SqlDocSample.'
    ROLLBACK
GO
CREATE SYNONYM dbo.Orders FOR Sales.Orders
GO
CREATE ROLE SqlDocReaders AUTHORIZATION dbo
GO
CREATE USER sqldoc FOR LOGIN sqldoc WITH DEFAULT_SCHEMA = dbo
GO
EXEC sp_addrolemember 'SqlDocReaders', 'sqldoc'
EXEC sp_addrolemember N'db_datareader', N'sqldoc'
GO
CREATE RULE dbo.rPositive AS @value > 0
GO
CREATE QUEUE dbo.OrderQueue
GO
CREATE EVENT NOTIFICATION TableChanges ON DATABASE FOR CREATE_TABLE, DROP_TABLE
TO SERVICE 'http://schemas.microsoft.com/SQL/Notifications/EventNotificationService', 'current database'
GO
CREATE FULLTEXT CATALOG SqlDocCatalog AS DEFAULT
GO
CREATE REMOTE SERVICE BINDING OrderBinding TO SERVICE '//SqlDoc/Orders' WITH USER = sqldoc
GO
GRANT SELECT ON dbo.Orders TO SqlDocReaders
GRANT RECEIVE ON dbo.OrderQueue TO SqlDocReaders
GRANT SEND ON SERVICE::[http://schemas.microsoft.com/SQL/ServiceBroker/ServiceBroker] TO SqlDocReaders
GO
SET NOCOUNT ON
INSERT INTO dbo.Customers (CustomerCode, Name, Email, City, Country) VALUES
    ('ALFKI', N'Alfreds Futterkiste', 'alfred@example.com', N'Berlin', N'Germany'),
    ('BONAP', N'Bon app''', 'bon@example.com', N'Marseille', N'France'),
    ('NORTS', N'North/South', NULL, N'London', N'UK')
INSERT INTO dbo.Customers (CustomerCode, Name, City) VALUES ('KOENE', N'Königlich Essen', N'Brandenburg')
INSERT INTO dbo.Products (Name, UnitPrice) VALUES (N'Chai', 18.00), (N'Chang', 19.00), (N'Aniseed Syrup', 10.00), (N'Tofu', 23.25)
UPDATE dbo.Products SET Discontinued = 1 WHERE Name = N'Aniseed Syrup'
INSERT INTO Sales.Orders (CustomerID, OrderDate, Status, Comment) VALUES
    (1, '2009-03-02T10:15:00', 'S', N'First order'),
    (1, '2009-04-11T09:00:00', 'P', NULL),
    (2, '2009-04-12T14:30:00', 'N', N'Call before delivery')
INSERT INTO Sales.OrderLines (OrderID, ProductID, Quantity, UnitPrice) VALUES
    (1000, 1, 10, 18.00), (1000, 2, 5, 19.00), (1001, 4, 2, 23.25), (1002, 3, 12, 10.00)
GO
EXEC sp_addextendedproperty @name = N'MS_Description', @value = N'Sample database documented by SqlDoc.'
EXEC sp_addextendedproperty @name = N'MS_Description', @value = N'Objects of the sales process.', @level0type = N'SCHEMA', @level0name = N'Sales'
EXEC sp_addextendedproperty @name = N'MS_Description', @value = N'Customers who place orders.',
    @level0type = N'SCHEMA', @level0name = N'dbo', @level1type = N'TABLE', @level1name = N'Customers'
EXEC sp_addextendedproperty N'MS_Description', N'Surrogate key of the customer.', N'SCHEMA', N'dbo', N'TABLE', N'Customers', N'COLUMN', N'CustomerID'
EXEC sp_addextendedproperty N'MS_Description', N'Display name of the customer.', N'SCHEMA', N'dbo', N'TABLE', N'Customers', N'COLUMN', N'Name'
EXEC sp_addextendedproperty N'MS_Description', N'Products that can be ordered.', N'SCHEMA', N'dbo', N'TABLE', N'Products'
EXEC sp_addextendedproperty N'MS_Description', N'Price per unit in EUR.', N'SCHEMA', N'dbo', N'TABLE', N'Products', N'COLUMN', N'UnitPrice'
EXEC sp_addextendedproperty N'MS_Description', N'Order headers.', N'SCHEMA', N'Sales', N'TABLE', N'Orders'
EXEC sp_addextendedproperty N'MS_Description', N'N = new, P = processing, S = shipped, C = cancelled.', N'SCHEMA', N'Sales', N'TABLE', N'Orders', N'COLUMN', N'Status'
EXEC sp_addextendedproperty N'MS_Description', N'Order lines, one per product.', N'SCHEMA', N'Sales', N'TABLE', N'OrderLines'
EXEC sp_addextendedproperty N'MS_Description', N'Orders with their customer.', N'SCHEMA', N'dbo', N'VIEW', N'vCustomerOrders'
EXEC sp_addextendedproperty N'MS_Description', N'Lists the orders of one customer.', N'SCHEMA', N'dbo', N'PROCEDURE', N'GetCustomerOrders'
EXEC sp_addextendedproperty N'MS_Description', N'Orders waiting to be shipped.', N'SCHEMA', N'dbo', N'QUEUE', N'OrderQueue'
GO
USE master
GO
