Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The colour-chart rule editor (a rule: pane, area, script, symbol, colour) and the scripts of a colour chart's rules,
''' which the script compiler turns into the functions the chart calls.
''' </summary>
Public Class frmColorChartRule
    Inherits OTGraphs2008.frmSettingsDialog

    Private msTemplate As String
    Private moColorChart As CColorChart

    Private WithEvents cmbPane As New System.Windows.Forms.ComboBox
    Private cmbArea As New System.Windows.Forms.ComboBox
    Private txtRule As New System.Windows.Forms.TextBox
    Private txtSymbol As New System.Windows.Forms.TextBox

    Public Sub New(ByVal sTemplate As String, ByVal oColorChart As CColorChart)
        MyBase.New()
        msTemplate = sTemplate
        moColorChart = oColorChart
        Call InitializeComponent()
    End Sub

    ''' <summary>The dialog's controls: pane, area, rule script, symbol, colour, OK and Cancel.</summary>
    Private Sub InitializeComponent()
        Me.Text = TL("Color Chart Rule")
        Me.ClientSize = New System.Drawing.Size(400, 250)
        cmbPane.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        cmbArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        txtRule.Multiline = True
        txtRule.Height = 70
        LayoutRows(70, New String() {TL("Pane"), TL("Area"), TL("Rule"), TL("Symbol"), TL("Color")}, New System.Windows.Forms.Control() {cmbPane, cmbArea, txtRule, txtSymbol, cmdColor})
    End Sub

    ''' <summary>The areas of the chosen pane, the ones a rule may colour.</summary>
    Private Sub cmbPane_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPane.SelectedIndexChanged
        Dim nPane As Integer = moColorChart.GetPaneIndex(PaneChartZone(CStr(cmbPane.SelectedItem)))
        cmbArea.Items.Clear()
        If nPane < 0 Then Exit Sub
        For nArea As Integer = 0 To moColorChart.Item(nPane).NumColorPaneAreas - 1
            cmbArea.Items.Add(moColorChart.Item(nPane).Item(nArea).Area)
        Next nArea
        If cmbArea.Items.Count > 0 Then cmbArea.SelectedIndex = 0
    End Sub

    ''' <summary>The chart zone of a pane as the options form names it ("zone name - indicators").</summary>
    Private Shared Function PaneChartZone(ByVal sPane As String) As enuPCDChartZone
        Dim nPos As Integer = sPane.IndexOf("-"c)
        If nPos > 0 Then sPane = sPane.Substring(0, nPos)
        Return CType([Enum].Parse(GetType(enuPCDChartZone), sPane.Trim(), True), enuPCDChartZone)
    End Function

    ''' <summary>A new rule for the pane and area named (the list holds the panes' names).</summary>
    Public Sub ShowMe(ByVal sPane As String, ByVal sArea As String, ByVal sRule As String, ByVal oPaneNames As ArrayList)
        cmbPane.Items.AddRange(oPaneNames.ToArray())
        cmbPane.SelectedIndex = Math.Max(cmbPane.FindStringExact(sPane), IIf(cmbPane.Items.Count > 0, 0, -1))
        If cmbArea.FindStringExact(sArea) >= 0 Then cmbArea.SelectedIndex = cmbArea.FindStringExact(sArea)
        txtRule.Text = sRule
        txtSymbol.Text = "Current"
        cmdColor.BackColor = System.Drawing.Color.Blue
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse Len(Trim(txtRule.Text)) = 0 OrElse cmbArea.SelectedIndex < 0 Then Exit Sub
        moColorChart.AddColorChartRule(PaneChartZone(CStr(cmbPane.SelectedItem)), cmbArea.Text, txtRule.Text, txtSymbol.Text, cmdColor.BackColor, "CC" & Guid.NewGuid().ToString("N"))
        Call CompileRules()
    End Sub

    ''' <summary>Edits rule nRuleIndex of an area.</summary>
    Public Sub ShowMe(ByVal oPane As CColorPane, ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal oPaneNames As ArrayList)
        Dim nPane As Integer = moColorChart.GetPaneIndex(oPane.ChartZone)
        cmbPane.Items.Add(oPane.Pane)
        cmbPane.SelectedIndex = 0
        cmbPane.Enabled = False
        cmbArea.SelectedIndex = cmbArea.FindStringExact(oArea.Area)
        cmbArea.Enabled = False
        txtRule.Text = oArea.Rule(nRuleIndex)
        txtSymbol.Text = oArea.Symbol(nRuleIndex)
        cmdColor.BackColor = oArea.Color(nRuleIndex)
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse Len(Trim(txtRule.Text)) = 0 Then Exit Sub
        moColorChart.ChangeColorChartRule(nPane, oPane.GetAreaIndex(oArea.Area), nRuleIndex, txtRule.Text, txtSymbol.Text, cmdColor.BackColor)
        Call CompileRules()
    End Sub

    ''' <summary>The colour chart's rules compiled again (as a template compiles them when it loads), so the charts draw with them.</summary>
    Private Sub CompileRules()
        Dim sLog As String = ""
        Call SaveScripts(moColorChart, msTemplate)
        If Not OTVBA2008.CIDE.GetInstance().Compile(enuVBACompileProject.enuVBACompileProject_ColorChart, msTemplate, False, False, False, True, Now, sLog) Then
            MsgBox("Compile error: " & vbCrLf & sLog, MsgBoxStyle.Exclamation, "Color chart compile errors")
        Else
            OTVBA2008.modGlobals.goIDE.UpdateDelegates(enuVBACompileProject.enuVBACompileProject_ColorChart)
        End If
        Call DeleteScripts(moColorChart, msTemplate)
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

    ''' <summary>The folder of a template's colour-chart scripts (AppPath\VBA\ColorCharts\template).</summary>
    Public Shared Function ScriptFolder(ByVal sTemplate As String) As String
        Return OTUtility2008.modAppUtils.AppPath() & OTVBA2008.CIDE.VBA_DIRECTORY & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.enuColorChartFunc, sTemplate)
    End Function

    ''' <summary>The rule's script under its function's name: a Boolean function, True on the bars the rule colours.</summary>
    Private Shared Sub SaveScript(ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal sTemplate As String)
        Dim sScript As String = oArea.Rule(nRuleIndex).Replace(vbCrLf, " ").Trim
        If Len(oArea.Function(nRuleIndex)) = 0 OrElse Len(sScript) = 0 Then Exit Sub
        If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then sScript = "Return " & sScript
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.enuColorChartFunc, sTemplate, oArea.Function(nRuleIndex), sScript, True)
    End Sub

    Private Shared Sub DeleteScript(ByVal oArea As CColorPaneArea, ByVal nRuleIndex As Integer, ByVal sTemplate As String)
        Dim sPath As String = ScriptFolder(sTemplate) & "\" & oArea.Function(nRuleIndex) & OTVBA2008.CIDE.VBA_EXTENSION
        If Len(oArea.Function(nRuleIndex)) > 0 AndAlso System.IO.File.Exists(sPath) Then System.IO.File.Delete(sPath)
    End Sub

End Class
