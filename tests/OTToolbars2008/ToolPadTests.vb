Imports Xunit
Imports OTToolbars2008

Public Class ToolPadTests

    <Fact>
    Public Sub MainWindowGivesAPadForEverySide()
        ' CToolBars docks into the pads mdiMain.InitToolPads hands back; a side without one floats its toolbars.
        Using frmMain As New OTCore2008.mdiMain
            Dim aoPads(enuTB_Align.TB_ALIGN_RIGHT) As INSToolPad
            frmMain.InitToolPads(aoPads)
            Assert.Null(aoPads(enuTB_Align.TB_FLOATING))
            For nAlign As Integer = enuTB_Align.TB_ALIGN_TOP To enuTB_Align.TB_ALIGN_RIGHT
                Assert.IsType(Of OTCore2008.CToolPadMDI)(aoPads(nAlign))
            Next
        End Using
    End Sub

End Class
