Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports OTToolbars2008

Public Class ToolbarTests

    <Fact>
    Public Sub ToolbarPlaceIsKeptAcrossSessions()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd")
        Try
            Dim oIni As New CIni(sPath, "Ini")
            Dim oSaved As New CToolBar(True)
            oSaved.Align = enuTB_Align.TB_ALIGN_LEFT
            oSaved.Left = 120
            oSaved.Top = 45
            oSaved.Order = 3
            oSaved.Visible = False
            Call New CPersistToolBar(oIni).Save("Strategies", oSaved)
            oIni.Dispose()

            Dim oRead As New CIni(sPath, "Ini")
            Dim oPersist As New CPersistToolBar(oRead)
            Dim oLoaded As New CToolBar(True)
            oPersist.Load("Strategies", oLoaded)
            Assert.Equal(enuTB_Align.TB_ALIGN_LEFT, oLoaded.Align)
            Assert.Equal(120.0!, oLoaded.Left)
            Assert.Equal(45.0!, oLoaded.Top)
            Assert.Equal(3, oLoaded.Order)
            Assert.False(oLoaded.Visible)

            ' never saved: the defaults stay; a floating-only toolbar stays floating
            Dim oOther As New CToolBar(True)
            oPersist.Load("Tutorials", oOther)
            Assert.Equal(enuTB_Align.TB_ALIGN_TOP, oOther.Align)
            Assert.True(oOther.Visible)
            Dim oFloating As New CToolBar(False)
            oPersist.Load("Strategies", oFloating)
            Assert.Equal(enuTB_Align.TB_FLOATING, oFloating.Align)
            oRead.Dispose()
        Finally
            IO.File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub ToolbarDocksOnlyWhereItsModeAllows()
        Dim oToolBar As New CToolBar(True)
        oToolBar.Allow(enuMode.EXCEL, "RTB")
        Assert.True(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_ALIGN_RIGHT))
        Assert.False(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_ALIGN_LEFT))
        Assert.True(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_FLOATING))
        Assert.False(oToolBar.AllowedAt(enuMode.WORD, enuTB_Align.TB_ALIGN_TOP))
    End Sub

End Class
