Option Explicit On

Imports AlbeTix
Imports OTBrokerageUtility2008
Imports dao

Partial Public Class CTradePlanManager

    ''' <summary>
    ''' Made by OTBrokerageEngine2008 CBrokerManager (default manager, no client) and by each broker client's
    ''' TradePlanManager. The web link and the vendor symbol tables exist before Initialize
    ''' loads the plans.
    ''' </summary>
    Public Sub New(ByVal oClient As IBrokerClient, ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, _
                   ByVal oOTUtility As IOTUtility, ByVal oBrokerageDB As Database)
        moOTWeb = New COTWeb
        moVendorUtils = New CVendorUtils
        Initialize(oClient, oDataManager, oAnalyzeManager, oOTUtility, oBrokerageDB)
    End Sub

End Class
