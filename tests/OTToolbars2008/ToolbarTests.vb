Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports OTToolbars2008

''' <summary>
''' Covers three things: a toolbar's place saved to and read back from a file, the places a toolbar
''' may dock in each mode, and the toolbars being enabled again after the View &gt; Toolbars dialog.
''' </summary>
Public Class ToolbarTests

    <Fact>
    Public Sub ToolbarPlaceIsKeptAcrossSessions()
        ' A new file name under the temp folder for each run, so no earlier run's saved place is
        ' read back. The Finally deletes it.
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
            ' The writer is disposed before a second CIni opens the same file, so the load below
            ' reads only what was stored.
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
            ' "Tutorials" was never saved, so Load leaves the constructor's defaults: docked at
            ' the top and visible.
            oPersist.Load("Tutorials", oOther)
            Assert.Equal(enuTB_Align.TB_ALIGN_TOP, oOther.Align)
            Assert.True(oOther.Visible)
            ' A toolbar built with False reads the "Strategies" record saved as left-docked, yet
            ' keeps TB_FLOATING.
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
        ' After "RTB" is allowed for EXCEL, right and floating are allowed there and left is not.
        ' WORD, which had no Allow call, refuses top.
        oToolBar.Allow(enuMode.EXCEL, "RTB")
        Assert.True(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_ALIGN_RIGHT))
        Assert.False(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_ALIGN_LEFT))
        Assert.True(oToolBar.AllowedAt(enuMode.EXCEL, enuTB_Align.TB_FLOATING))
        Assert.False(oToolBar.AllowedAt(enuMode.WORD, enuTB_Align.TB_ALIGN_TOP))
    End Sub

    <Fact>
    Public Sub ToolbarsAreEnabledAgainAfterViewToolbarsOK()
        ' While View > Toolbars is open the main window's menu is disabled; its OK lays the toolbars out then.
        Dim oSavedIni As CIni = OTUtility2008.modMain.goGlobals.goIni
        ' Both globals are replaced below and put back in the Finally, so later tests see the
        ' originals.
        Dim oSavedInfo As INSToolbarsInfo = OTToolbars2008.modMain.goOTCallBack
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd")
        ' True while any frmToolBars form is visible. The fake callback reports the main menu
        ' enabled only when this is False.
        Dim fnDialogOpen As Func(Of Boolean) = Function() System.Windows.Forms.Application.OpenForms.OfType(Of frmToolBars)().Any(Function(f) f.Visible)
        Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
        ' The dialog is open before ShowToolbarsForm returns, so a Windows Forms timer on the same
        ' thread clicks its OK from inside that message loop. Stopping the timer first keeps it
        ' from clicking again.
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As frmToolBars In System.Windows.Forms.Application.OpenForms.OfType(Of frmToolBars)().ToList()
                                        oTimer.Stop()
                                        DirectCast(oForm.AcceptButton, System.Windows.Forms.Button).PerformClick()
                                    Next
                                End Sub
        OTUtility2008.modMain.goGlobals.goIni = New CIni(sPath, "INI")
        ' The fake answers only get_MDIMenuEnabled. Every other member returns Nothing.
        OTToolbars2008.modMain.goOTCallBack = CFake.Make(Of INSToolbarsInfo)(Function(s, a) If(s = "get_MDIMenuEnabled", CObj(Not fnDialogOpen()), Nothing))
        Try
            Dim oToolBars As New CToolBars
            oTimer.Start()
            oToolBars.ShowToolbarsForm()
            ' cmbStrategy is enabled after OK, so the toolbars were laid out with the menu
            ' reported enabled, not with the disabled state seen while the dialog was open.
            Assert.True(oToolBars.Forms.OfType(Of frmTBStrategy)().Single().cmbStrategy.Enabled)
        Finally
            oTimer.Dispose()
            OTToolbars2008.modMain.goOTCallBack = oSavedInfo
            OTUtility2008.modMain.goGlobals.goIni.Dispose()
            OTUtility2008.modMain.goGlobals.goIni = oSavedIni
            IO.File.Delete(sPath)
        End Try
    End Sub

End Class
