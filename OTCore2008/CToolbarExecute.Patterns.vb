Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain
Imports OTToolbars2008
Imports OTToolbars2008.modMain
Imports OTPatternEngine2008

''' <summary>The pattern settings: which of the engine's patterns are looked for and at what power the charts and the
''' focus list show them. They are kept in the program's INI (section Patterns) and read at the start.</summary>
Partial Friend Class CToolbarExecute

    Friend Const INI_SECT_PATTERNS As String = "Patterns"
    Friend Shared ReadOnly PatternNames() As String = {CPatternEngineLib.DOUBLE_TOP, CPatternEngineLib.DOUBLE_BOTTOM}

    ''' <summary>Edit > Patterns (and a chart's pattern plot): the pattern settings.</summary>
    Public Sub PatternsEdit() Implements INSToolbarExecute.PatternsEdit
        Using oForm As New frmPatterns
            oForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>The power the charts and the focus list show patterns of; the charts are drawn again in it.</summary>
    Public Sub PatternsSetPower(ByVal nPower As enuPatternPower) Implements INSToolbarExecute.PatternsSetPower
        If goToolBars IsNot Nothing Then goToolBars.TB.PatternPower = nPower
        goGlobals.goIni.SaveData(INI_SECT_PATTERNS, "Power", CInt(nPower))
        If goChartTemplateMgr Is Nothing Then Exit Sub
        ' As a chart-book page does for its custom template, a chart's template takes the toolbar's power.
        CChartTemplateMgr.GetChartTemplate().PatternPowerToolbar = nPower
        If gmdiMain Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso DirectCast(oChild, frmChart).Chart.Template IsNot Nothing Then
                DirectCast(oChild, frmChart).Chart.Template.PatternPowerToolbar = nPower
                DirectCast(oChild, frmChart).Chart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
            End If
        Next oChild
    End Sub

    ''' <summary>The start reads the pattern settings: patterns on, each pattern on, and the power.</summary>
    Friend Shared Sub LoadPatternSettings()
        goPatternMgr.PatternsEnabled = goGlobals.goIni.LoadData(INI_SECT_PATTERNS, "Enabled", True)
        For Each sName As String In PatternNames
            goPatternMgr.PatternEnabled(sName) = goGlobals.goIni.LoadData(INI_SECT_PATTERNS, sName, True)
        Next sName
        goToolbarExecute.PatternsSetPower(CType(goGlobals.goIni.LoadData(INI_SECT_PATTERNS, "Power", CInt(enuPatternPower.enuPatternPowerOff)), enuPatternPower))
    End Sub

    ''' <summary>Keeps which patterns are looked for.</summary>
    Friend Shared Sub SavePatternSettings()
        goGlobals.goIni.SaveData(INI_SECT_PATTERNS, "Enabled", goPatternMgr.PatternsEnabled)
        For Each sName As String In PatternNames
            goGlobals.goIni.SaveData(INI_SECT_PATTERNS, sName, goPatternMgr.PatternEnabled(sName))
        Next sName
    End Sub

End Class
