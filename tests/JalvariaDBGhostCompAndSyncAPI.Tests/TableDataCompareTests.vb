''' <summary>
''' Table data compare and sync, behind the licence check: CompAndSync.AddTableToCompare and AddDataTableToCompare
''' hand each table to g_oUserSettings, and the data steps, GetDataMissingExtra and GetDataDifferences find its rules
''' again through GetDataTableRules. The comparison itself starts by making a CompareDatabases, which needs a row from
''' each server; the stand-in gives none, so it is not run here.
''' </summary>
<Collection("Globals")>
Public Class TableDataCompareTests

    <Fact>
    Public Sub TablesAddedForDataCompareAreFoundWithTheirRules()
        g_oUserSettings = New clsUserSettings()
        g_oUserSettings.AddTableToCompare("[dbo].[Orders]")
        g_oUserSettings.AddDataTableToCompare("sales.Customer", False, True, True, False, True, "Id > 10", False, {"Id", "Name"},
                                              CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement)
        Assert.Equal({"[dbo].[Orders]", "[sales].[Customer]"}, g_oUserSettings.GetTablesToCompare())

        Dim Rules As CompAndSync.DataComparisonOptionsForTables = Nothing
        Assert.True(g_oUserSettings.GetDataTableRules("SALES", "customer", False, Rules))
        Assert.Equal({False, True, True, False, True, False}, {Rules.checkforAdditionalRows, Rules.checkforDifferencesWithinRows, Rules.checkforMissingRows, Rules.DisableForeignKeys, Rules.IgnoreIdentityColumn, Rules.FireTriggers})
        Assert.Equal("Id > 10", Rules.FilterWhereClause)
        Assert.Equal({"Id", "Name"}, Rules.SuppliedColumnList)
        Assert.Equal(CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement, Rules.RuleForMissingColumnsOnInsert)

        Assert.True(g_oUserSettings.GetDataTableRules("dbo", "Orders", False, Rules))
        Assert.Equal({True, True, True, True, False, True}, {Rules.checkforAdditionalRows, Rules.checkforDifferencesWithinRows, Rules.checkforMissingRows, Rules.DisableForeignKeys, Rules.IgnoreIdentityColumn, Rules.FireTriggers})
        Assert.Empty(Rules.SuppliedColumnList)
        Assert.False(g_oUserSettings.GetDataTableRules("dbo", "Invoices", False, Rules))

        ' A table added after a lookup is found too.
        g_oUserSettings.AddTableToCompare("dbo.Invoices")
        Assert.True(g_oUserSettings.GetDataTableRules("dbo", "Invoices", False, Rules))
    End Sub

End Class
