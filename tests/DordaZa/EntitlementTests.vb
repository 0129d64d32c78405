Imports Xunit
Imports AlbeTix
Imports DordaZa

''' <summary>
''' The entitlements the download server grants at login (the gateway stand-in's comma list), as the
''' login result checks them.
''' </summary>
Public Class EntitlementTests

    <Fact>
    Public Sub LoginEntitlementsGrantOnlyTheirSubscriptionCountryAndType()
        Dim asGranted() As String = Split("OmniScan=US/enuStock;trial, Data=US/enuStock/RT+CA/enuStock", ",")
        Assert.True(modEntitlementsUtils.IsEntitledForSubscription(asGranted, "OmniScan", "US", enuSymbolType.enuStock, False))
        Assert.False(modEntitlementsUtils.IsEntitledForSubscription(asGranted, "OmniScan", "CA", enuSymbolType.enuStock, False))
        Assert.False(modEntitlementsUtils.IsEntitledForSubscription(asGranted, "OmniScan", "US", enuSymbolType.enuStock, True))
        Assert.True(modEntitlementsUtils.IsEntitledForSubscription(asGranted, "Data", "US", enuSymbolType.enuStock, True))
        Assert.False(modEntitlementsUtils.IsEntitledForSubscription(asGranted, "Data", "CA", enuSymbolType.enuStock, True))
        ' The stand-in's default grants nothing.
        Assert.False(modEntitlementsUtils.IsEntitledForSubscription(Split("", ","), "OmniScan", "US", enuSymbolType.enuStock, False))
    End Sub

End Class
