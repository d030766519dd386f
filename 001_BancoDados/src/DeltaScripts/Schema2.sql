CREATE VIEW dbo.CustomerOrderTotal
AS
SELECT c.CustomerID, c.Name, SUM(o.Amount) AS Total
FROM dbo.Customer c
JOIN dbo.CustomerOrder o ON o.CustomerID = c.CustomerID
GROUP BY c.CustomerID, c.Name
