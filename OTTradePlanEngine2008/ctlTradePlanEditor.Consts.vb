Option Explicit On

Partial Public Class ctlTradePlanEditor

    ''' <summary>Width of the grids and frames of a panel column (the designer's sizes).</summary>
    Private Const MIN_WIDTH As Integer = 224
    ''' <summary>Back colour of a step row of the plan view, and of a condition that does not validate.</summary>
    Private Shared ReadOnly STEPCOLOR As Color = Color.LightSteelBlue
    Private Shared ReadOnly INVALIDCOLOR As Color = Color.MistyRose
    ''' <summary>The notice on virtual conditions opened by the link, in the application folder.</summary>
    Private Const VIRTUAL_NOTICE_FILE As String = "\Help\VirtualNotice.htm"
    ''' <summary>The symbol key of the script files the editor compiles (mode enuEditPlan).</summary>
    Private Const VBA_EDIT_PLAN As String = "EditPlan"

End Class
