Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The hot strategy finder's window inside the main window (CHotStrategyFinder): the settings it runs with, the
''' results of the last run, a chart of the best strategy, and the Settings and Run buttons.
''' </summary>
Public Class frmHotStrategyFinder
    Inherits System.Windows.Forms.Form

    ''' <summary>The user asks to change the settings (CHotStrategyFinder shows frmHotStrategyFinderSettings).</summary>
    Public Event EditSettings()
    ''' <summary>The user asks for a run with the current settings.</summary>
    Public Event RunAnalysis()

    Private WithEvents cmdSettings As System.Windows.Forms.Button
    Private WithEvents cmdRun As System.Windows.Forms.Button
    Private WithEvents picChart As System.Windows.Forms.PictureBox
    Private lvwResults As System.Windows.Forms.ListView

    Private mtSettings As TypeHotStrategyFinderSettings
    Private mtRunResults As TypeHotStrategyFinderRunResults
    Private moChart As IOTGraph
    Private moMain As INSGenericCallback
    Private manSettings() As Byte
    Private mbSettingsChanged As Boolean

    Public Sub New()
        MyBase.New()
        cmdSettings = New System.Windows.Forms.Button
        cmdRun = New System.Windows.Forms.Button
        picChart = New System.Windows.Forms.PictureBox
        cmdSettings.Text = "&Settings..."
        cmdSettings.SetBounds(8, 8, 90, 24)
        cmdRun.Text = "&Run"
        cmdRun.SetBounds(106, 8, 90, 24)
        lvwResults = New System.Windows.Forms.ListView With {.View = System.Windows.Forms.View.Details, .FullRowSelect = True}
        lvwResults.SetBounds(8, 40, 400, 150)
        lvwResults.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        For Each sColumn As String In {"Rank", "Strategy", "NT", "HR", "PPT", "P%", "APR", "PPT*NT"}
            lvwResults.Columns.Add(sColumn, If(sColumn = "Strategy", 120, 50))
        Next
        Me.Controls.Add(lvwResults)
        picChart.SetBounds(8, 196, 400, 144)
        picChart.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Bottom
        Me.Controls.Add(cmdSettings)
        Me.Controls.Add(cmdRun)
        Me.Controls.Add(picChart)
        Me.Text = "Hot Strategy Finder"
    End Sub

    Public Sub Initialize(ByRef tSettings As TypeHotStrategyFinderSettings, ByRef tRunResults As TypeHotStrategyFinderRunResults, ByVal oChart As IOTGraph, ByVal oMain As INSGenericCallback, ByRef anSettings() As Byte, ByVal oIni As OTUtility2008.CIni)
        mtSettings = tSettings
        mtRunResults = tRunResults
        moChart = oChart
        moMain = oMain
        manSettings = anSettings
    End Sub

    ''' <summary>New settings (after EditSettings) and the results that go with them.</summary>
    Public Sub UpdateSettings(ByRef tSettings As TypeHotStrategyFinderSettings, ByRef tRunResults As TypeHotStrategyFinderRunResults)
        mtSettings = tSettings
        mtRunResults = tRunResults
        mbSettingsChanged = True
        Call DisplayResults(tRunResults, Nothing)
    End Sub

    ''' <summary>What the window holds when it closes: whether the settings changed, and the last results.</summary>
    Public Sub GetValues(ByRef bSettings As Boolean, ByRef tRunResults As TypeHotStrategyFinderRunResults)
        bSettings = mbSettingsChanged
        tRunResults = mtRunResults
    End Sub

    Public Sub Terminate(ByVal oIni As OTUtility2008.CIni)
        moChart = Nothing
        moMain = Nothing
    End Sub

    ''' <summary>Shows a run's results (the ranked strategies and their statistics) and charts the best one.</summary>
    Public Sub DisplayResults(ByRef tRunResults As TypeHotStrategyFinderRunResults, ByVal oExtra As Object)
        mtRunResults = tRunResults
        lvwResults.Items.Clear()
        If tRunResults.atResults IsNot Nothing Then
            For Each tResult As TypeHotStrategyFinderResults In tRunResults.atResults.OrderBy(Function(t) t.nRank)
                With tResult.tCumulativeStats
                    lvwResults.Items.Add(New System.Windows.Forms.ListViewItem({CStr(tResult.nRank), tResult.sStrategy, CStr(.nNT), CStr(.fHR), CStr(.fPPT), CStr(.fPPercent), CStr(.fAPR), CStr(.fPPTNT)}))
                End With
            Next
        End If
        ' The chart of the best strategies is drawn anew.
        picChart.Invalidate()
    End Sub

    Public Sub InvalidatePicBox()
        picChart.Invalidate()
    End Sub

    Private Sub cmdSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSettings.Click
        RaiseEvent EditSettings()
    End Sub

    Private Sub cmdRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRun.Click
        RaiseEvent RunAnalysis()
    End Sub

End Class
