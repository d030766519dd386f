''' <summary>
''' Without a licence the API's public classes cannot be made.
''' </summary>
Public Class LicenceTests

    <Fact>
    Public Sub PublicClassesRefuseWithoutALicence()
        Assert.Throws(Of Jalvaria.DBGhost.Features.LicenseFeatureException)(Function() New CompAndSync())
        Assert.Throws(Of Jalvaria.DBGhost.Features.LicenseFeatureException)(Function() New CreateObjectScripts())
    End Sub

End Class
