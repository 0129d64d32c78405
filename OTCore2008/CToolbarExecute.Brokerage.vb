Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modLocalize
Imports OTUtility2008.modMain

''' <summary>
''' The brokerage toolbar and View menu: orders entered long or short on the active chart's symbol through a trade plan
''' of the open profile's template (else the default one) in the default broker's default account, its position closed, and the broker's portfolio,
''' notifications, alerts and fulcrums shown; the FOLIOfn manager behind its licence.
''' </summary>
Partial Friend Class CToolbarExecute
    Implements INSBrokerComm

    Private moFolioLib As OTFOLIOfn2008.CFOLIOfnLib

    Public Sub BrokerageEnterLong() Implements OTToolbars2008.INSToolbarExecute.BrokerageEnterLong
        Call EnterPosition(IOrder.enuOrderAction.enuOAAutoBuy)
    End Sub

    Public Sub BrokerageEnterShort() Implements OTToolbars2008.INSToolbarExecute.BrokerageEnterShort
        Call EnterPosition(IOrder.enuOrderAction.enuOAAutoSell)
    End Sub

    ''' <summary>The active chart's symbol (False, with a message, when no chart or no connected broker is there).</summary>
    Private Function ActiveSymbol(ByRef oClient As IBrokerClient, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType) As Boolean
        oClient = goBrokerManager.DefaultBroker
        If oClient Is Nothing OrElse Not oClient.Connected Then
            MsgBox(TL("No broker is connected."), MsgBoxStyle.Exclamation)
        ElseIf gfrmActiveChart Is Nothing OrElse Len(gfrmActiveChart.Symbol) = 0 Then
            MsgBox(TL("Open a chart of the symbol first."), MsgBoxStyle.Exclamation)
        Else
            sSymbol = gfrmActiveChart.Symbol
            ' The brokerage keys the symbol as its data knows it (the paper broker's orders and positions, the plan's symbol object).
            Dim oSymbol As New OTProcess2008.CSymbol With {.Symbol = sSymbol}
            sCountry = oSymbol.Country
            sExchange = oSymbol.Exchange
            nSymbolType = oSymbol.SymType
            Return True
        End If
        Return False
    End Function

    Private Sub EnterPosition(ByVal nAction As IOrder.enuOrderAction)
        Dim oClient As IBrokerClient = Nothing
        Dim sSymbol As String = "", sCountry As String = "", sExchange As String = "", nSymbolType As enuSymbolType
        Dim sError As String = ""
        If Not ActiveSymbol(oClient, sSymbol, sCountry, sExchange, nSymbolType) Then Exit Sub
        If oClient.DefaultAccount Is Nothing Then
            MsgBox(TL("The broker %1 has no account.", oClient.Name), MsgBoxStyle.Exclamation)
        ElseIf Not oClient.TradePlanManager.CreateTradePlanAutoEx(If(goProfile Is Nothing, "", goProfile.Name), "", sSymbol, sCountry, oClient.DefaultAccount.AccountName, nAction, 0, sError) Then
            MsgBox(sError, MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>Closes the active chart's trade plan, else its position in the default account.</summary>
    Public Sub BrokerageClosePosition() Implements OTToolbars2008.INSToolbarExecute.BrokerageClosePosition
        Dim oClient As IBrokerClient = Nothing
        Dim sSymbol As String = "", sCountry As String = "", sExchange As String = "", nSymbolType As enuSymbolType
        Dim sError As String = ""
        Dim bClosed As Boolean
        If Not ActiveSymbol(oClient, sSymbol, sCountry, sExchange, nSymbolType) OrElse oClient.DefaultAccount Is Nothing Then Exit Sub
        If oClient.TradePlanManager.HasActiveTradePlan(sSymbol, sCountry, sExchange, nSymbolType) Then
            bClosed = oClient.TradePlanManager.CloseTradePlan(sSymbol, sCountry, sExchange, nSymbolType, sError)
        Else
            bClosed = oClient.ClosePosition(oClient.DefaultAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType, True, sError)
        End If
        If Not bClosed AndAlso Len(sError) > 0 Then MsgBox(sError, MsgBoxStyle.Exclamation)
    End Sub

    Public Sub BrokerageViewNotifications() Implements OTToolbars2008.INSToolbarExecute.BrokerageViewNotifications
        goBrokerManager.ShowNotifications()
    End Sub

    Public Sub BrokerageViewPortfolio() Implements OTToolbars2008.INSToolbarExecute.BrokerageViewPortfolio
        goBrokerManager.ShowPositionInfo()
    End Sub

    Public Sub BrokerageViewAlerts() Implements OTToolbars2008.INSToolbarExecute.BrokerageViewAlerts
        goBrokerManager.AlertManager.ViewAlerts()
    End Sub

    Public Sub ViewFulcrumList() Implements OTToolbars2008.INSToolbarExecute.ViewFulcrumList
        Dim oPlanMgr As ITradePlanManager = goBrokerManager.TradePlanManager
        If oPlanMgr Is Nothing Then oPlanMgr = goBrokerManager.GlobalTradePlanManager
        oPlanMgr.FulcrumManager.ShowFulcrumList()
    End Sub

    ''' <summary>The FOLIOfn manager, made on its first use and shown; only with its licence.</summary>
    Public Sub FOLIOfnDisplay() Implements OTToolbars2008.INSToolbarExecute.FOLIOfnDisplay
        If Not goSecurity.AuthorizedFOLIOfn Then
            MsgBox(TL("FOLIOfn is not authorized."), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If moFolioLib Is Nothing Then
            moFolioLib = New OTFOLIOfn2008.CFOLIOfnLib
            moFolioLib.InitError(OTUtility2008.modAppUtils.AppPath(), "FOLIOfn.log", OTUtility2008.modAppUtils.AppPath() & OTMDB)
        End If
        If Not moFolioLib.IsManagerLoaded Then moFolioLib.LoadFolioManager(Me, New OTProcess2008.CSymbol, CInt(gmdiMain.Handle))
        If moFolioLib.IsManagerLoaded Then
            moFolioLib.ShowFolioManager()
        Else
            MsgBox(TL("The FOLIOfn site could not be reached."), MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>A security of a folio is charted.</summary>
    Private Sub PlotSecurity(ByVal oSymbol As INSSymbol) Implements INSBrokerComm.PlotSecurity
        goOTProcessCallback.CmdRequest(enuCommandId.enuFL_SetQuickChart, oSymbol.Symbol, enuProcessRequire.PROCESS_APPMESSAGE)
    End Sub

    ''' <summary>The focus list shows the folios' positions again.</summary>
    Private Sub SetPositionInFL(ByVal sSymbol As String, ByVal nPosition As enuOrderTransactions) Implements INSBrokerComm.SetPositionInFL
        goOTProcessCallback.FLRefresh()
    End Sub

    Private Sub ResetAllPositionsInFL() Implements INSBrokerComm.ResetAllPositionsInFL
        goOTProcessCallback.FLRefresh()
    End Sub

End Class
