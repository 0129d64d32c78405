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

    ''' <summary>Set when a script of one of the template's plots changed, so the final call redraws the charts once.</summary>
    Private mbScriptChanged As Boolean

    Private ReadOnly Property IOTVBAScriptNotify_VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority Implements AlbeTix.IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Return AlbeTix.enumNotifyPriority.enuMedium
        End Get
    End Property

    ''' <summary>The colour chart's rule functions were compiled again: the charts of the template redraw with them.</summary>
    Private Sub IOTVBAScriptNotify_DelegatesUpdated(ByVal nType As AlbeTix.enuVBACompileProject) Implements AlbeTix.IOTVBAScriptNotify.DelegatesUpdated
        If nType = AlbeTix.enuVBACompileProject.enuVBACompileProject_ColorChart OrElse nType = AlbeTix.enuVBACompileProject.enuCompileAll Then Call Refresh(True)
    End Sub

    ''' <summary>Plots of a changed script take a new object of the recompiled class, with their settings.</summary>
    Private Sub IOTVBAScriptNotify_VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String) Implements AlbeTix.IOTVBAScriptNotify.VBAScriptChanged
        If asProgID Is Nothing Then Exit Sub
        For Each sProgID As String In asProgID
            For nPlot As Integer = 0 To mcolPlots.Count - 1
                If StrComp(mcolPlots.Item(nPlot).ProgID, sProgID, CompareMethod.Text) = 0 AndAlso TypeOf mcolPlots.Item(nPlot).Plottable Is AlbeTix.CPlottableBase Then
                    mcolPlots.Item(nPlot).Plottable = ClonePlottable(CType(mcolPlots.Item(nPlot).Plottable, AlbeTix.CPlottableBase), sProgID)
                    mbScriptChanged = True
                End If
            Next nPlot
        Next sProgID
    End Sub

    Private Sub IOTVBAScriptNotify_VBAScriptChangedFinalCall() Implements AlbeTix.IOTVBAScriptNotify.VBAScriptChangedFinalCall
        If Not mbScriptChanged Then Exit Sub
        mbScriptChanged = False
        mbDirty = True
        Call Refresh(True)
    End Sub

    ''' <summary>The plots of a deleted script leave the template.</summary>
    Private Sub IOTVBAScriptNotify_VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String) Implements AlbeTix.IOTVBAScriptNotify.VBAScriptDeleted
        Dim bRemoved As Boolean = False
        For nPlot As Integer = mcolPlots.Count - 1 To 0 Step -1
            If StrComp(mcolPlots.Item(nPlot).ProgID, sProgID, CompareMethod.Text) = 0 Then
                Call RemovePlot(nPlot)
                bRemoved = True
            End If
        Next nPlot
        If bRemoved Then Call Refresh(True)
    End Sub

End Class
