Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain

''' <summary>Edit > Brokerage and Edit > Tradeplans: the brokerage engine's settings and trade-plan templates.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>The brokers, their accounts and options (the broker manager's settings form); the saved default broker is connected again.</summary>
    Private Sub EditBrokerageSettings()
        goBrokerManager.EditSettings()
    End Sub

    ''' <summary>The trade-plan templates: the template manager, whose editor and setup make and change them.</summary>
    Public Sub EditTradeplans() Implements IOTProcessCallback.EditTradeplans
        Dim sError As String = ""
        Dim oPlanMgr As ITradePlanManager = goBrokerManager.TradePlanManager
        If oPlanMgr Is Nothing Then oPlanMgr = goBrokerManager.GlobalTradePlanManager
        If Not oPlanMgr.ManageTemplates(True, sError) AndAlso Len(sError) > 0 Then MsgBox(sError, MsgBoxStyle.Exclamation)
    End Sub

End Class
