Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The toolbar set: which toolbar forms exist and how their places are named.
''' </summary>
Public Module modToolBars

    ''' <summary>Name of the fulcrum-line toolbar's place in the INI (goFLToolBar).</summary>
    Friend Const FL_TOOLBAR_NAME As String = "Fulcrum Line"

    ''' <summary>Every docked toolbar, in its default order.</summary>
    Friend Function CreateToolbarForms() As List(Of frmTBBase)
        Dim colForms As New List(Of frmTBBase)
        colForms.Add(New frmTBStrategy)
        colForms.Add(New frmTBBrokerage)
        colForms.Add(New frmTBFulcrum)
        colForms.Add(New frmTBFOLIOfn)
        colForms.Add(New frmTBTutorials)
        colForms.Add(New frmTBChartBook)
        colForms.Add(New frmTBChartMonths)
        colForms.Add(New frmTBPeriodicity)
        colForms.Add(New frmTBQuickChart)
        colForms.Add(New frmTBDrawing)
        Return colForms
    End Function

    Public Function AlignDescription(ByVal nAlign As enuTB_Align) As String
        Select Case nAlign
            Case enuTB_Align.TB_ALIGN_TOP : Return TL("Top")
            Case enuTB_Align.TB_ALIGN_BOTTOM : Return TL("Bottom")
            Case enuTB_Align.TB_ALIGN_LEFT : Return TL("Left")
            Case enuTB_Align.TB_ALIGN_RIGHT : Return TL("Right")
            Case Else : Return TL("Floating")
        End Select
    End Function

End Module
