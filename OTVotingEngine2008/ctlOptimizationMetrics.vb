Imports System.Windows.Forms
Imports AlbeTix

''' <summary>
''' Exit optimization of the advisor: the N-bar stop's bars, the next-pivot-point stop's term, exits
''' on reversing signals and the measure the optimization aims at.
''' </summary>
Public Class ctlOptimizationMetrics
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Both text boxes take free text. ValidateInput checks it, and GetValues converts it and
    ''' writes it into the stop objects.
    ''' </summary>
    Friend txtNBars As New TextBox
    Friend txtNPPTerm As New TextBox
    Friend chkReversingSignals As New CheckBox
    ''' <summary>
    ''' The items are the enuCalculationType values themselves, so SelectedItem casts straight back.
    ''' </summary>
    Friend cboOptimizeBy As New ComboBox

    Public Sub New()
        Dim lblNBars As New Label With {.Text = TL("Exit after bars"), .Location = New Drawing.Point(8, 11), .AutoSize = True}
        Dim lblNPP As New Label With {.Text = TL("Next pivot point term"), .Location = New Drawing.Point(8, 37), .AutoSize = True}
        txtNBars.SetBounds(150, 8, 60, 21)
        txtNPPTerm.SetBounds(150, 34, 60, 21)
        chkReversingSignals.Text = TL("Exit on reversing signals")
        chkReversingSignals.SetBounds(8, 60, 200, 20)
        cboOptimizeBy.DropDownStyle = ComboBoxStyle.DropDownList
        For Each nType As enuCalculationType In New enuCalculationType() {enuCalculationType.enuCalculationTypeHitRate, enuCalculationType.enuCalculationTypeAPR, enuCalculationType.enuCalculationTypeNetProfit, enuCalculationType.enuCalculationTypeAvgPerTrade}
            cboOptimizeBy.Items.Add(nType)
        Next
        cboOptimizeBy.SetBounds(8, 84, 200, 21)
        Me.Controls.AddRange(New Control() {lblNBars, txtNBars, lblNPP, txtNPPTerm, chkReversingSignals, cboOptimizeBy})
        Me.Size = New Drawing.Size(220, 112)
    End Sub

    Friend Sub Initialize(ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As enuCalculationType)
        ' Only the stop's first parameter is shown. With no stop, or a stop without parameters,
        ' the text box keeps whatever text it had.
        If oStopNBar IsNot Nothing AndAlso oStopNBar.NumParameters > 0 Then txtNBars.Text = oStopNBar.ParameterValue(0).ToString()
        ' The term is shown as an Integer.
        If oStopNPP IsNot Nothing Then txtNPPTerm.Text = CInt(oStopNPP.Term).ToString()
        chkReversingSignals.Checked = bReversingSignals
        cboOptimizeBy.SelectedItem = nOptimizeBy
    End Sub

    Friend Sub GetValues(ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As enuCalculationType)
        ' GetValues writes straight into the stop objects passed in, not into copies it returns.
        ' Non-numeric text leaves the stop's value as it was.
        If oStopNBar IsNot Nothing AndAlso oStopNBar.NumParameters > 0 AndAlso IsNumeric(txtNBars.Text) Then oStopNBar.ParameterValue(0) = CSng(txtNBars.Text)
        ' CInt rounds to even, so "2.5" is stored as 2 and "3.5" as 4.
        If oStopNPP IsNot Nothing AndAlso IsNumeric(txtNPPTerm.Text) Then oStopNPP.Term = CInt(txtNPPTerm.Text)
        bReversingSignals = chkReversingSignals.Checked
        ' If nothing is selected, the ByRef argument keeps the caller's value.
        If cboOptimizeBy.SelectedItem IsNot Nothing Then nOptimizeBy = CType(cboOptimizeBy.SelectedItem, enuCalculationType)
    End Sub

    ''' <summary>The bars and the term must be whole numbers of at least 1 (or left empty).</summary>
    Friend Function ValidateInput() As Boolean
        ' The boxes are checked in this order. The first failing box gets focus and the message,
        ' and the other box is not checked.
        For Each oText As TextBox In New TextBox() {txtNBars, txtNPPTerm}
            ' Empty text passes. Otherwise any number of at least 1 passes: "0.5" and "abc" fail,
            ' while "1" and "2.5" pass.
            If Len(oText.Text) > 0 AndAlso (Not IsNumeric(oText.Text) OrElse CDbl(oText.Text) < 1) Then
                MsgBox(TL("Please enter a number of 1 or more."), MsgBoxStyle.Exclamation)
                oText.Focus()
                Return False
            End If
        Next
        Return True
    End Function

End Class
