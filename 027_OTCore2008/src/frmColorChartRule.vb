Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The colour-chart rule editor (a rule: pane, area, script, symbol, colour) and the scripts of a colour chart's rules,
''' which the script compiler turns into the functions the chart calls.
''' </summary>
Public Class frmColorChartRule
    Inherits System.Windows.Forms.Form

    Private msTemplate As String
    Private moColorChart As CColorChart

    Public Sub New(ByVal sTemplate As String, ByVal oColorChart As CColorChart)
        MyBase.New()
        msTemplate = sTemplate
        moColorChart = oColorChart
    End Sub

    ''' <summary>A new rule for the pane and area named (the list holds the panes' names).</summary>
    Public Sub ShowMe(ByVal sPane As String, ByVal sArea As String, ByVal sRule As String, ByVal oPaneNames As ArrayList)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Edits rule nRuleIndex of an area.</summary>
    Public Sub ShowMe(ByVal oPane As CColorPane, ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal oPaneNames As ArrayList)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Gives the script IDE one script per rule of the colour chart, under the template's name.</summary>
    Public Shared Sub SaveScripts(ByVal oColorChart As CColorChart, ByVal sTemplate As String)
        For i As Integer = 0 To oColorChart.NumColorPanes - 1
            For j As Integer = 0 To oColorChart.Item(i).NumColorPaneAreas - 1
                For k As Integer = 0 To oColorChart.Item(i).Item(j).NumCriteriaRules - 1
                    Call SaveScript(oColorChart.Item(i).Item(j), k, sTemplate)
                Next k
            Next j
        Next i
    End Sub

    ''' <summary>Takes the scripts SaveScripts gave back out of the script IDE.</summary>
    Public Shared Sub DeleteScripts(ByVal oColorChart As CColorChart, ByVal sTemplate As String)
        For i As Integer = 0 To oColorChart.NumColorPanes - 1
            For j As Integer = 0 To oColorChart.Item(i).NumColorPaneAreas - 1
                For k As Integer = 0 To oColorChart.Item(i).Item(j).NumCriteriaRules - 1
                    Call DeleteScript(oColorChart.Item(i).Item(j), k, sTemplate)
                Next k
            Next j
        Next i
    End Sub

    Private Shared Sub SaveScript(ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal sTemplate As String)
        Throw New NotImplementedException()
    End Sub

    Private Shared Sub DeleteScript(ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal sTemplate As String)
        Throw New NotImplementedException()
    End Sub

End Class
