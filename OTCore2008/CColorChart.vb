Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' A template's colour chart: for panes of the chart (CColorPane, one per chart zone) and areas of a pane
''' (CColorPaneArea: "Bar", "Bar Edge", "Volume" ...), rules in priority order, each giving a colour to the bars
''' where its script (Rule, on Symbol) is true. Changes are reported with the pane, area and rule indexes.
''' </summary>
Public Class CColorChart
    Implements IDisposable

    Public Event RuleAdded(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer)
    Public Event RuleChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String)
    Public Event ColorChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldColor As Integer)
    Public Event SymbolChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String)
    Public Event PriorityChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer)
    Public Event RuleDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal nOldColor As Integer)

    Private ReadOnly mcolPanes As New List(Of CColorPane)
    Private mnUpdateDepth As Integer

    ''' <summary>A colour chart always has the top (price bars) and the bottom (volume) pane, which the options form always lists.</summary>
    Public Sub New()
        Call AddDefaultPanes()
    End Sub

    ''' <summary>The top pane with the areas of the price bars, the bottom one with the volume's (the areas the chart colours).</summary>
    Public Sub AddDefaultPanes()
        Call AddPane(enuPCDChartZone.ePCDChartTop)
        Call AddPane(enuPCDChartZone.ePCDChartBottom)
        mcolPanes(GetPaneIndex(enuPCDChartZone.ePCDChartTop)).GetAreaIndex("Bar")
        mcolPanes(GetPaneIndex(enuPCDChartZone.ePCDChartTop)).GetAreaIndex("Bar Edge")
        mcolPanes(GetPaneIndex(enuPCDChartZone.ePCDChartBottom)).GetAreaIndex("Volume")
    End Sub

    Public ReadOnly Property NumColorPanes() As Integer
        Get
            Return mcolPanes.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CColorPane
        Get
            Return mcolPanes(nIndex)
        End Get
    End Property

    Public ReadOnly Property ColorPane(ByVal nIndex As Integer) As CColorPane
        Get
            Return mcolPanes(nIndex)
        End Get
    End Property

    ''' <summary>Index of the pane of the chart zone, or -1.</summary>
    Public Function GetPaneIndex(ByVal nChartZone As enuPCDChartZone) As Integer
        ' The chart asks for its price and volume zones, which the rules keep as the top and the bottom pane.
        If nChartZone = enuPCDChartZone.enuChartPrice Then nChartZone = enuPCDChartZone.ePCDChartTop
        If nChartZone = enuPCDChartZone.enuChartVolume Then nChartZone = enuPCDChartZone.ePCDChartBottom
        Return mcolPanes.FindIndex(Function(oPane As CColorPane) oPane.ChartZone = nChartZone)
    End Function

    ''' <summary>Adds the pane of a chart zone (once).</summary>
    Public Sub AddPane(ByVal nChartZone As enuPCDChartZone)
        If GetPaneIndex(nChartZone) < 0 Then mcolPanes.Add(New CColorPane(nChartZone))
    End Sub

    Public Sub RemovePane(ByVal nChartZone As enuPCDChartZone)
        Dim nIndex As Integer = GetPaneIndex(nChartZone)
        If nIndex >= 0 Then mcolPanes.RemoveAt(nIndex)
    End Sub

    ''' <summary>Deletes the rule of priority nPriority (1 = first) in area sArea of the pane of nChartZone (RuleDeleted).</summary>
    Public Sub DeleteColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nPriority As Integer)
        Dim nPane As Integer = GetPaneIndex(nChartZone)
        Dim nArea As Integer
        Dim oArea As CColorPaneArea
        Dim sOldRule As String
        Dim nOldColor As Integer
        If nPane < 0 Then Exit Sub
        nArea = mcolPanes(nPane).GetAreaIndex(sArea)
        oArea = mcolPanes(nPane).Item(nArea)
        If nPriority < 1 OrElse nPriority > oArea.NumCriteriaRules Then Exit Sub
        sOldRule = oArea.Rule(nPriority - 1)
        nOldColor = System.Drawing.ColorTranslator.ToOle(oArea.Color(nPriority - 1))
        oArea.DeleteRule(nPriority - 1)
        RaiseEvent RuleDeleted(nPane, nArea, nPriority - 1, nPriority, sOldRule, nOldColor)
    End Sub

    ''' <summary>Adds a rule at the lowest priority of area sArea of the pane of nChartZone (the pane and area made when missing); RuleAdded.</summary>
    Public Function AddColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal sRule As String, ByVal sSymbol As String, ByVal oColor As System.Drawing.Color, ByVal sFunction As String) As Integer
        Call AddPane(nChartZone)
        Dim nPane As Integer = GetPaneIndex(nChartZone)
        Dim nArea As Integer = mcolPanes(nPane).GetAreaIndex(sArea)
        Dim nRule As Integer = mcolPanes(nPane).Item(nArea).AddRule(sRule, sSymbol, oColor, sFunction)
        RaiseEvent RuleAdded(nPane, nArea, nRule)
        Return nRule
    End Function

    ''' <summary>Gives rule nRule of an area a new script, symbol and colour, each change reported (RuleChanged, SymbolChanged, ColorChanged).</summary>
    Public Sub ChangeColorChartRule(ByVal nPane As Integer, ByVal nArea As Integer, ByVal nRule As Integer, ByVal sRule As String, ByVal sSymbol As String, ByVal oColor As System.Drawing.Color)
        Dim oArea As CColorPaneArea = mcolPanes(nPane).Item(nArea)
        Dim sOld As String = oArea.Rule(nRule)
        Dim nOldColor As Integer = System.Drawing.ColorTranslator.ToOle(oArea.Color(nRule))
        If sOld <> sRule Then
            oArea.Rule(nRule) = sRule
            RaiseEvent RuleChanged(nPane, nArea, nRule, sOld)
        End If
        sOld = oArea.Symbol(nRule)
        If sOld <> sSymbol Then
            oArea.Symbol(nRule) = sSymbol
            RaiseEvent SymbolChanged(nPane, nArea, nRule, sOld)
        End If
        If nOldColor <> System.Drawing.ColorTranslator.ToOle(oColor) Then
            oArea.Color(nRule) = oColor
            RaiseEvent ColorChanged(nPane, nArea, nRule, nOldColor)
        End If
    End Sub

    ''' <summary>Several changes in a row (the options form's edits); nested calls count.</summary>
    Public Sub BeginUpdate()
        mnUpdateDepth = mnUpdateDepth + 1
    End Sub

    Public Sub EndUpdate()
        If mnUpdateDepth > 0 Then mnUpdateDepth = mnUpdateDepth - 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mcolPanes.Clear()
    End Sub

End Class

''' <summary>The colour rules of one chart zone (pane), by area.</summary>
Public Class CColorPane

    Private mnChartZone As enuPCDChartZone
    Private ReadOnly mcolAreas As New List(Of CColorPaneArea)

    Public Sub New(ByVal nChartZone As enuPCDChartZone)
        mnChartZone = nChartZone
    End Sub

    ''' <summary>The pane's name as the options form lists it ("Top", "Bottom", "Price", "Volume" or the zone's name).</summary>
    Public Shared Function GetChartZonePane(ByVal nChartZone As enuPCDChartZone) As String
        Return [Enum].GetName(GetType(enuPCDChartZone), nChartZone)
    End Function

    Public ReadOnly Property ChartZone() As enuPCDChartZone
        Get
            Return mnChartZone
        End Get
    End Property

    ''' <summary>The pane's name (GetChartZonePane of its zone).</summary>
    Public ReadOnly Property Pane() As String
        Get
            Return GetChartZonePane(mnChartZone)
        End Get
    End Property

    Public ReadOnly Property NumColorPaneAreas() As Integer
        Get
            Return mcolAreas.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CColorPaneArea
        Get
            Return mcolAreas(nIndex)
        End Get
    End Property

    Public ReadOnly Property ColorPaneArea(ByVal nIndex As Integer) As CColorPaneArea
        Get
            Return mcolAreas(nIndex)
        End Get
    End Property

    ''' <summary>Index of the area named sArea, added when the pane has none.</summary>
    Public Function GetAreaIndex(ByVal sArea As String) As Integer
        Dim nIndex As Integer = mcolAreas.FindIndex(Function(oArea As CColorPaneArea) StrComp(oArea.Area, sArea, CompareMethod.Text) = 0)
        If nIndex < 0 Then
            mcolAreas.Add(New CColorPaneArea(sArea))
            nIndex = mcolAreas.Count - 1
        End If
        Return nIndex
    End Function

End Class

''' <summary>The rules of one area of a pane, in priority order (rule 0 first).</summary>
Public Class CColorPaneArea

    Private Class TypeRule
        Public sRule As String
        Public sSymbol As String
        Public oColor As System.Drawing.Color
        Public sFunction As String
    End Class

    Private msArea As String
    Private ReadOnly mcolRules As New List(Of TypeRule)

    Public Sub New(ByVal sArea As String)
        msArea = sArea
    End Sub

    Public ReadOnly Property Area() As String
        Get
            Return msArea
        End Get
    End Property

    Public ReadOnly Property NumCriteriaRules() As Integer
        Get
            Return mcolRules.Count
        End Get
    End Property

    ''' <summary>The rule's priority as the options form shows it (1 = first).</summary>
    Default Public ReadOnly Property Item(ByVal nRuleIndex As Integer) As Integer
        Get
            Return nRuleIndex + 1
        End Get
    End Property

    Public Property Rule(ByVal nRuleIndex As Integer) As String
        Get
            Return mcolRules(nRuleIndex).sRule
        End Get
        Set(ByVal Value As String)
            mcolRules(nRuleIndex).sRule = Value
        End Set
    End Property

    ''' <summary>The symbol the rule is evaluated on ("Current" = the chart's symbol).</summary>
    Public Property Symbol(ByVal nRuleIndex As Integer) As String
        Get
            Return mcolRules(nRuleIndex).sSymbol
        End Get
        Set(ByVal Value As String)
            mcolRules(nRuleIndex).sSymbol = Value
        End Set
    End Property

    Public Property Color(ByVal nRuleIndex As Integer) As System.Drawing.Color
        Get
            Return mcolRules(nRuleIndex).oColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            mcolRules(nRuleIndex).oColor = Value
        End Set
    End Property

    ''' <summary>The name of the rule's compiled script function.</summary>
    Public Property [Function](ByVal nRuleIndex As Integer) As String
        Get
            Return mcolRules(nRuleIndex).sFunction
        End Get
        Set(ByVal Value As String)
            mcolRules(nRuleIndex).sFunction = Value
        End Set
    End Property

    ''' <summary>The rule's priority as the options form shows it (1 = first).</summary>
    Public ReadOnly Property Priority(ByVal nRuleIndex As Integer) As Integer
        Get
            Return nRuleIndex + 1
        End Get
    End Property

    ''' <summary>Moves rule nRuleIndex one place up (earlier) or down.</summary>
    Public Sub ChangePriority(ByVal nRuleIndex As Integer, ByVal bMoveUp As Boolean)
        Dim nOther As Integer = IIf(bMoveUp, nRuleIndex - 1, nRuleIndex + 1)
        If nRuleIndex < 0 OrElse nRuleIndex >= mcolRules.Count OrElse nOther < 0 OrElse nOther >= mcolRules.Count Then Exit Sub
        Dim oRule As TypeRule = mcolRules(nRuleIndex)
        mcolRules(nRuleIndex) = mcolRules(nOther)
        mcolRules(nOther) = oRule
    End Sub

    Public Sub DeleteRule(ByVal nRuleIndex As Integer)
        mcolRules.RemoveAt(nRuleIndex)
    End Sub

    ''' <summary>Adds a rule at the lowest priority; returns its index.</summary>
    Public Function AddRule(ByVal sRule As String, ByVal sSymbol As String, ByVal oColor As System.Drawing.Color, ByVal sFunction As String) As Integer
        Dim oRule As New TypeRule
        oRule.sRule = sRule
        oRule.sSymbol = IIf(Len(sSymbol) = 0, "Current", sSymbol)
        oRule.oColor = oColor
        oRule.sFunction = sFunction
        mcolRules.Add(oRule)
        Return mcolRules.Count - 1
    End Function

End Class
