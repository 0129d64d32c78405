Option Strict Off
Option Explicit On

Partial Public Class CChartTemplate

    ''' <summary>What of a template changed, so what a chart takes over from it (flags).</summary>
    <Flags()> _
    Public Enum enuTemplateUpdate
        enuChartSettings = 1
        enuIndicatorPlots = 2
        enuSystemPlots = 4
        enuStopPlots = 8
        enuPatternPlots = 16
        enuMeasurementPlots = 32
        enuTradePlanPlots = 64
        enuRTStats = 128
        enuAllPlots = enuIndicatorPlots Or enuSystemPlots Or enuStopPlots Or enuPatternPlots Or enuMeasurementPlots Or enuTradePlanPlots
        enuAll = enuChartSettings Or enuAllPlots Or enuRTStats
    End Enum

    ''' <summary>The id the script IDE gave this template when it subscribed to script notifications.</summary>
    Private mnVBAScriptNotifyUniqueID As Integer

    Private Property IOTVBAScriptNotify_VBAScriptNotifyUniqueID() As Integer Implements AlbeTix.IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Return mnVBAScriptNotifyUniqueID
        End Get
        Set(ByVal Value As Integer)
            mnVBAScriptNotifyUniqueID = Value
        End Set
    End Property

    Private ReadOnly Property IOTVBAScriptNotify_VBAScriptNotifyName() As String Implements AlbeTix.IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Return msName
        End Get
    End Property

    Private ReadOnly Property IOTVBAScriptNotify_VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority Implements AlbeTix.IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Private Sub IOTVBAScriptNotify_DelegatesUpdated(ByVal nType As AlbeTix.enuVBACompileProject) Implements AlbeTix.IOTVBAScriptNotify.DelegatesUpdated
        Throw New NotImplementedException()
    End Sub

    Private Sub IOTVBAScriptNotify_VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String) Implements AlbeTix.IOTVBAScriptNotify.VBAScriptChanged
        Throw New NotImplementedException()
    End Sub

    Private Sub IOTVBAScriptNotify_VBAScriptChangedFinalCall() Implements AlbeTix.IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Throw New NotImplementedException()
    End Sub

    Private Sub IOTVBAScriptNotify_VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String) Implements AlbeTix.IOTVBAScriptNotify.VBAScriptDeleted
        Throw New NotImplementedException()
    End Sub

End Class
