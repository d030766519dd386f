CREATE TABLE dbo.Customer
(
    CustomerID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_Customer PRIMARY KEY,
    Name nvarchar(100) NOT NULL
)
CREATE TABLE dbo.CustomerOrder
(
    OrderID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_CustomerOrder PRIMARY KEY,
    CustomerID int NOT NULL CONSTRAINT FK_CustomerOrder_Customer REFERENCES dbo.Customer (CustomerID),
    Amount money NOT NULL
)
