Option Strict Off
Option Explicit On

Partial Public Class CChart

    ''' <summary>The chart's template changed (its Refresh, as the options form saves an edit): the chart takes it again and redraws.</summary>
    Private Sub moTemplate_Apply(ByVal bRefreshFlag As Boolean) Handles moTemplate.Apply
        Call ApplyTemplate(True, bRefreshFlag, CChartTemplate.enuTemplateUpdate.enuAll)
    End Sub

End Class
