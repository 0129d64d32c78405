Option Strict Off
Option Explicit On

Imports AlbeTix

Namespace OTInteractiveBrokers2008

    ''' <summary>STAND-IN (stubs/Brokers) for the Interactive Brokers connector; see CBrokerStandIn.</summary>
    Public Class CIBClient
        Inherits CBrokerStandIn

        Public Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, ByVal oNotifyManager As OTBrokerageUtility2008.CNotificationManager, ByVal oBrokerageDB As dao.Database, ByVal oThreadSynch As OTUtility2008.frmThreadSynch)
            MyBase.New("Interactive Brokers")
        End Sub

    End Class

End Namespace
