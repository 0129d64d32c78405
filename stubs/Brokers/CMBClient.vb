Option Strict Off
Option Explicit On

Imports AlbeTix

Namespace OTMBTrading2008

    ''' <summary>STAND-IN (stubs/Brokers) for the MB Trading connector; see CBrokerStandIn.</summary>
    Public Class CMBClient
        Inherits CBrokerStandIn

        Public Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, ByVal oNotifyManager As OTBrokerageUtility2008.CNotificationManager, ByVal oBrokerageDB As dao.Database, ByVal oThreadSynch As OTUtility2008.frmThreadSynch)
            MyBase.New("MB Trading")
        End Sub

    End Class

End Namespace
