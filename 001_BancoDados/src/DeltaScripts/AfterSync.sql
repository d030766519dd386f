IF NOT EXISTS (SELECT 1 FROM dbo.Customer) EXEC dbo.AddCustomer @Name = N'Sample customer'
