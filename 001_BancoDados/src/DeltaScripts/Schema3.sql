CREATE PROCEDURE dbo.AddCustomer
    @Name nvarchar(100)
AS
INSERT INTO dbo.Customer (Name) VALUES (@Name)
