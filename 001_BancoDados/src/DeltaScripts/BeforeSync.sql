IF OBJECT_ID('dbo.CustomerReport', 'V') IS NOT NULL DROP VIEW dbo.CustomerReport
