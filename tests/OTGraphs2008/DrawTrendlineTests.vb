Imports AlbeTix
Imports OTGraphs2008
Imports Xunit

Public Class DrawTrendlineTests

    ''' <summary>A line drawn from (0,0) to (10,10) without a picture (user = device coordinates).</summary>
    Private Shared Function DrawLine(ByVal nType As enuGraphType) As CDrawTrendline
        Dim oLine As New CDrawTrendline
        oLine.SetProperties(enuGraphProp.enuGraphType, nType)
        oLine.MouseDown(enuMouseButtons.enuLeftButton, 0, 0, 0, 0, 0, 100, 100)
        oLine.MouseUp(enuMouseButtons.enuLeftButton, 0, 10, 10, 0, 0, 100, 100)
        Return oLine
    End Function

    <Fact>
    Public Sub Trendline_HitTest()
        Dim oLine As CDrawTrendline = DrawLine(enuGraphType.enuTrendline)
        Assert.False(oLine.IsEmpty)
        Assert.True(oLine.MouseDown(enuMouseButtons.enuLeftButton, 0, 5, 7, 0, 0, 100, 100))
        Assert.True(oLine.Selected)
        Assert.False(oLine.MouseDown(enuMouseButtons.enuLeftButton, 0, 5, 15, 0, 0, 100, 100))
        Assert.False(oLine.Selected)
        ' Beyond the second point only a ray goes on.
        Assert.False(oLine.MouseDown(enuMouseButtons.enuLeftButton, 0, 30, 30, 0, 0, 100, 100))
        Assert.True(DrawLine(enuGraphType.enuRay).MouseDown(enuMouseButtons.enuLeftButton, 0, 30, 30, 0, 0, 100, 100))
    End Sub

    <Fact>
    Public Sub Trendline_DragAndSettingsRoundTrip()
        Dim oLine As CDrawTrendline = DrawLine(enuGraphType.enuTrendline)
        Dim oCopy As New CDrawTrendline
        ' Drag the second end from (10,10) to (10,20): (5,10) is then on the line, the old end (10,10) no longer.
        oLine.MouseDown(enuMouseButtons.enuLeftButton, 0, 10, 10, 0, 0, 100, 100)
        oLine.MouseUp(enuMouseButtons.enuLeftButton, 0, 10, 20, 0, 0, 100, 100)
        oCopy.SetSettings(oLine.GetSettings())
        Assert.True(oCopy.MouseDown(enuMouseButtons.enuLeftButton, 0, 5, 10, 0, 0, 100, 100))
        Assert.False(oCopy.MouseDown(enuMouseButtons.enuLeftButton, 0, 10, 10, 0, 0, 100, 100))
    End Sub

End Class
