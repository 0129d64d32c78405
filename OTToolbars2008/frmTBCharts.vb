Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports AlbeTix

''' <summary>
''' The chart toolbars (INSToolbarExecute's chart book, chart months, periodicity, quick chart and drawing commands):
''' each passes its control's choice to goToolbarExecute, and CToolBars shows the chart's state back on them.
''' </summary>
Friend MustInherit Class frmTBChartBase
    Inherits frmTBBase

    ''' <summary>The modes in which charts show, on the top and bottom pads.</summary>
    Protected Sub AllowChartModes()
        ' Each of these eight modes is passed to moToolBar.Allow with the same "TB" argument, so
        ' every chart toolbar that calls this gets an identical set of allowed modes.
        For Each nMode As enuMode In New enuMode() {enuMode.STARTUP_MODE, enuMode.WELCOME_MODE, enuMode.REAL_MODE, enuMode.LAB_MODE, enuMode.GAME_MODE, enuMode.AUTO_MODE, enuMode.REMOTE_MODE, enuMode.SIMULATION_MODE}
            moToolBar.Allow(nMode, "TB")
        Next nMode
    End Sub

    ''' <summary>oCtrl at (fX, 0), fW half-buttons wide, in both sizes.</summary>
    Protected Sub Place(ByVal oCtrl As Control, ByVal fX As Single, ByVal fW As Single, ByVal sTip As String)
        ' The control joins the form's Controls before its place is set. Its tip goes into Tag,
        ' which the base class shows through UpdateToolTips.
        Me.Controls.Add(oCtrl)
        oCtrl.Tag = sTip
        ' Only horizontal positions are given, at y 0 and 2 high (one button row). For example,
        ' Place(cmdLabel, 18, 3, …) puts that button at x 18, 3 wide, in both sizes.
        moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, oCtrl, fX, 0, fW, 2)
        moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, oCtrl, fX, 0, fW, 2)
    End Sub

    ''' <summary>Runs a toolbar command; its errors are logged.</summary>
    Protected Sub Execute(ByVal oCommand As Action)
        ' sNativeInfo goes ByRef to FilterNativeException inside the When filter. The filter runs
        ' before the Catch body, so the log gets whatever it put there.
        Dim sNativeInfo As String = String.Empty
        Try
            oCommand()
            ' HideFocus is reached only when the command returns without throwing. It hands the
            ' focus to the main window so keys reach the charts, not this control.
            Me.HideFocus()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

End Class

''' <summary>The chart book's tabs: choose, add, label, remove.</summary>
Friend Class frmTBChartBook
    Inherits frmTBChartBase

    ''' <summary>
    ''' TBName returns this shared name, and frmToolBars lists toolbars under it.
    ''' </summary>
    Friend Shared TOOLBARNAME As String = "Chart Book"
    Private WithEvents tabPages As New TabControl
    Private WithEvents cmdNew As New Button
    Private WithEvents cmdLabel As New Button
    Private WithEvents cmdRemove As New Button
    ''' <summary>
    ''' True while SetTabs rewrites the tabs. The SelectedIndexChanged events those changes raise
    ''' are then not sent to goToolbarExecute as user choices.
    ''' </summary>
    Private mbUpdating As Boolean

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        cmdNew.Text = "+" : cmdLabel.Text = "Abc" : cmdRemove.Text = "x"
        ' Each control starts where the previous one ends: tabs 0 to 16, + at 16 to 18, Abc at 18
        ' to 21, x at 21 to 23.
        Place(tabPages, 0, 16, TL("Chart book tabs"))
        Place(cmdNew, 16, 2, TL("New tab"))
        Place(cmdLabel, 18, 3, TL("Label the tab"))
        Place(cmdRemove, 21, 2, TL("Remove the tab"))
        ' One tab, named through TL("Page %1", "1") and chosen at index 0, shows until the chart
        ' book sends its tabs. mbUpdating keeps this choice from being executed.
        Call SetTabs(New String() {TL("Page %1", "1")}, 0)
        AllowChartModes()
    End Sub

    ''' <summary>The tabs as the chart book has them, nCurrent chosen.</summary>
    Friend Sub SetTabs(ByVal asTabs() As String, ByVal nCurrent As Integer)
        mbUpdating = True
        Try
            ' Surplus tabs go from the end first. With 4 tabs shown and 2 names given, indices 3
            ' and then 2 are removed, and tabs 0 and 1 are renamed below.
            Do While tabPages.TabPages.Count > asTabs.Length
                tabPages.TabPages.RemoveAt(tabPages.TabPages.Count - 1)
            Loop
            For nTab As Integer = 0 To asTabs.Length - 1
                ' Existing tabs are renamed in place and only the missing ones are added. With 1
                ' tab and 3 names, tab 0 is renamed and tabs 1 and 2 are added.
                If nTab < tabPages.TabPages.Count Then tabPages.TabPages(nTab).Text = asTabs(nTab) Else tabPages.TabPages.Add(asTabs(nTab))
            Next nTab
            ' An nCurrent outside the tabs, such as -1 or the count itself, leaves the selection
            ' as the control has it.
            If nCurrent >= 0 AndAlso nCurrent < tabPages.TabPages.Count Then tabPages.SelectedIndex = nCurrent
        Finally
            ' Finally clears the flag even if a tab operation throws. Otherwise every later user
            ' choice would be dropped by the handler.
            mbUpdating = False
        End Try
    End Sub

    Private Sub tabPages_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tabPages.SelectedIndexChanged
        ' SelectedIndex is -1 when no tab is chosen, so there is no index to send.
        If mbUpdating OrElse tabPages.SelectedIndex < 0 Then Exit Sub
        Execute(Sub() goToolbarExecute.ChartbookCurrentTab(tabPages.SelectedIndex))
    End Sub

    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Click
        Execute(Sub() goToolbarExecute.ChartBookNewTab(""))
    End Sub

    Private Sub cmdLabel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdLabel.Click
        Execute(Sub() goToolbarExecute.ChartBookLabelTab())
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        Execute(Sub() goToolbarExecute.ChartBookRemoveTab())
    End Sub

End Class

''' <summary>How many months of bars the charts show.</summary>
Friend Class frmTBChartMonths
    Inherits frmTBChartBase

    Friend Shared TOOLBARNAME As String = "Chart Months"
    Private WithEvents cmbMonths As New ComboBox

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        cmbMonths.DropDownStyle = ComboBoxStyle.DropDownList
        ' The items are Integers, so the handler turns SelectedItem back into months with CInt.
        ' Choosing the fourth item sends 6.
        For Each nMonths As Integer In New Integer() {1, 2, 3, 6, 9, 12, 18, 24, 36}
            cmbMonths.Items.Add(nMonths)
        Next nMonths
        Place(cmbMonths, 0, 5, TL("Months shown"))
        AllowChartModes()
    End Sub

    Private Sub cmbMonths_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbMonths.SelectedIndexChanged
        ' Every change of selection here is sent as a command; only -1 (nothing chosen) is
        ' skipped.
        If cmbMonths.SelectedIndex < 0 Then Exit Sub
        Execute(Sub() goToolbarExecute.ChartMonths(CInt(cmbMonths.SelectedItem)))
    End Sub

End Class

''' <summary>The charts' periodicity.</summary>
Friend Class frmTBPeriodicity
    Inherits frmTBChartBase

    Friend Shared TOOLBARNAME As String = "Periodicity"
    Private WithEvents cmbPeriod As New ComboBox
    ''' <summary>
    ''' Index i here matches item i of cmbPeriod (Daily, Weekly). SetPeriodicity and the handler use
    ''' this to map between combo index and enuPeriodicity.
    ''' </summary>
    Private ReadOnly manPeriods() As enuPeriodicity = {enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly}
    Private mbUpdating As Boolean

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        cmbPeriod.DropDownStyle = ComboBoxStyle.DropDownList
        cmbPeriod.Items.AddRange(New Object() {TL("Daily"), TL("Weekly")})
        Place(cmbPeriod, 0, 6, TL("Periodicity"))
        AllowChartModes()
    End Sub

    ''' <summary>Shows the active chart's periodicity.</summary>
    Friend Sub SetPeriodicity(ByVal nPeriodicity As enuPeriodicity)
        mbUpdating = True
        ' Weekly gives index 1. Array.IndexOf gives -1 for a periodicity not in manPeriods, which
        ' leaves nothing chosen in the combo.
        cmbPeriod.SelectedIndex = Array.IndexOf(manPeriods, nPeriodicity)
        mbUpdating = False
    End Sub

    Private Sub cmbPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbPeriod.SelectedIndexChanged
        If mbUpdating OrElse cmbPeriod.SelectedIndex < 0 Then Exit Sub
        ' The second argument is fixed at 1 for both choices.
        Execute(Sub() goToolbarExecute.PeriodicitySetPeriodicityCompression(manPeriods(cmbPeriod.SelectedIndex), 1))
    End Sub

End Class

''' <summary>A symbol typed here is charted (Enter).</summary>
Friend Class frmTBQuickChart
    Inherits frmTBChartBase

    Friend Shared TOOLBARNAME As String = "Quick Chart"
    Private WithEvents txtSymbol As New TextBox

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        ' Typed letters are made upper-case, so the symbol is sent in capitals.
        txtSymbol.CharacterCasing = CharacterCasing.Upper
        Place(txtSymbol, 0, 6, TL("Symbol to chart (Enter)"))
        AllowChartModes()
    End Sub

    Private Sub txtSymbol_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSymbol.KeyDown
        ' Only Enter with non-blank text acts; text of only spaces trims to length 0 and is
        ' ignored.
        If e.KeyCode <> Keys.Enter OrElse Len(Trim(txtSymbol.Text)) = 0 Then Exit Sub
        ' SuppressKeyPress keeps this Enter from being passed on to the TextBox as a key press.
        e.SuppressKeyPress = True
        Execute(Sub() goToolbarExecute.QuickChartChartSymbol(Trim(txtSymbol.Text)))
    End Sub

End Class

''' <summary>The drawing tools: pointer, trend lines, delete.</summary>
Friend Class frmTBDrawing
    Inherits frmTBChartBase

    Friend Shared TOOLBARNAME As String = "Drawing"

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()
        ' fX grows by 2 per tool, so the six 2-wide buttons sit at 0, 2, 4, 6, 8 and 10.
        Dim fX As Single = 0
        For Each oTool As Object() In New Object()() { _
                New Object() {"^", enuDrawCommand.enuDrawPointer, TL("Pointer")}, _
                New Object() {"/", enuDrawCommand.enuDrawSegment, TL("Trendline segment")}, _
                New Object() {"/>", enuDrawCommand.enuDrawRay, TL("Trendline ray")}, _
                New Object() {"<>", enuDrawCommand.enuDrawLine, TL("Trendline (full line)")}, _
                New Object() {"-", enuDrawCommand.enuDrawSupport, TL("Support/resistance line")}, _
                New Object() {"x", enuDrawCommand.enuDrawDelete, TL("Delete")}}
            Dim oButton As New Button
            ' nCommand is declared inside the loop body, so each button's lambda captures its own
            ' value rather than the last tool's.
            Dim nCommand As enuDrawCommand = CType(oTool(1), enuDrawCommand)
            oButton.Text = CStr(oTool(0))
            ' The buttons are created here rather than held in WithEvents fields, so their Click
            ' is wired with AddHandler.
            AddHandler oButton.Click, Sub() Execute(Sub() goToolbarExecute.DrawCommand(nCommand))
            Place(oButton, fX, 2, CStr(oTool(2)))
            fX += 2
        Next oTool
        AllowChartModes()
    End Sub

End Class
