Option Strict Off
Option Explicit On

' frmChartOptions' fields that Init sets and the other pieces read, and the font text its labels show.
Partial Friend Class frmChartOptions

    Private moTemplateMgr As CChartTemplateMgr
    Private moCustomTemplate As CChartTemplate
    Private mnCategory As CChartTemplateMgr.enuTemplateCategory

    ''' <summary>A font as the labels show it: "Arial, 9 pt, Bold Italic".</summary>
    Private Shared Function FontDescription(ByVal oFont As System.Drawing.Font) As String
        Dim sText As String = oFont.Name & ", " & Format(oFont.SizeInPoints, "0.#") & " pt"
        If oFont.Style <> System.Drawing.FontStyle.Regular Then sText = sText & ", " & oFont.Style.ToString().Replace(",", "")
        Return sText
    End Function

End Class
