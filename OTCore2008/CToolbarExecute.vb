Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports OTUtility2008.modMain
Imports OTToolbars2008

''' <summary>
''' The program's side of OTToolbars2008.INSToolbarExecute (OTToolbars2008.modMain.goToolbarExecute): what the toolbar
''' buttons and the View menu run.
''' </summary>
Partial Friend Class CToolbarExecute
    Implements INSToolbarExecute

    ''' <summary>The broker chosen on the brokerage toolbar becomes the default broker; the toolbar's own refresh while it switches is no new choice.</summary>
    Public Sub BrokerageSelectBroker(ByVal sBroker As String) Implements INSToolbarExecute.BrokerageSelectBroker
        ' SetDefaultBroker fills this with the reason when it fails, and that reason is the
        ' message shown.
        Dim sError As String = ""
        ' While SetDefaultBroker runs, the toolbar's refresh of its broker list can call back in
        ' here; the flag turns that nested call into a no-op. An empty name is also ignored.
        If mbSelectingBroker OrElse Len(sBroker) = 0 Then Exit Sub
        ' The comparison ignores case, so choosing the current default broker again does nothing,
        ' even as "broker" against "Broker".
        If goBrokerManager.DefaultBroker IsNot Nothing AndAlso StrComp(goBrokerManager.DefaultBroker.Name, sBroker, CompareMethod.Text) = 0 Then Exit Sub
        ' The flag is set only after both early exits, so those exits never leave it set.
        mbSelectingBroker = True
        ' The Finally clears the flag even if SetDefaultBroker throws; without it, every later
        ' choice of broker would be ignored.
        Try
            If Not goBrokerManager.SetDefaultBroker(sBroker, sError) Then MsgBox(sError, MsgBoxStyle.Exclamation)
        Finally
            mbSelectingBroker = False
        End Try
    End Sub

    ''' <summary>
    ''' Set only for the duration of a SetDefaultBroker call in BrokerageSelectBroker.
    ''' </summary>
    Private mbSelectingBroker As Boolean

    ''' <summary>The charts' periodicity: the main one changes and the chart book is drawn again in it.</summary>
    Public Sub PeriodicitySetPeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSToolbarExecute.PeriodicitySetPeriodicityCompression
        ' The globals are set before the loop and the reload, so both already see the new main
        ' periodicity and compression.
        goGlobals.MainPeriodicity = nPeriodicity
        goGlobals.MainCompression = nCompression
        If Not gmdiMain Is Nothing Then
            For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
                ' A chart whose LockTimeFrame is set keeps its own periodicity; only the other
                ' chart windows are switched. The TypeOf test guards the DirectCast.
                If TypeOf oChild Is frmChart AndAlso Not DirectCast(oChild, frmChart).Chart.LockTimeFrame Then DirectCast(oChild, frmChart).PeriodicityCompression(nPeriodicity, nCompression)
            Next oChild
        End If
        ' One reload of the whole chart book follows the per-chart changes, instead of one reload
        ' per chart.
        goOTProcessCallback.ChartBookReload(True, String.Empty)
    End Sub

    ''' <summary>
    ''' This sends the same mode-change request as SwitchMode; AllowOnlyOnce is passed with it in
    ''' both.
    ''' </summary>
    Public Sub RemoteChangeMode(ByVal nMode As enuMode) Implements INSToolbarExecute.RemoteChangeMode
        goOTProcessCallback.CmdRequest(enuCommandId.enuModeChange, nMode, enuProcessRequire.AllowOnlyOnce)
    End Sub

    Public Sub SwitchMode(ByVal nMode As enuMode) Implements INSToolbarExecute.SwitchMode
        goOTProcessCallback.CmdRequest(enuCommandId.enuModeChange, nMode, enuProcessRequire.AllowOnlyOnce)
    End Sub

    ''' <summary>View > Chart Options: the options form on the active chart's template (else the default template).</summary>
    Public Sub ViewChartOptions() Implements INSToolbarExecute.ViewChartOptions
        Dim oTemplate As CChartTemplate = Nothing
        ' The fallback chain: the active chart's template, else the default template when there is
        ' no active chart, no Chart, or a Chart with no template.
        If Not gfrmActiveChart Is Nothing AndAlso Not gfrmActiveChart.Chart Is Nothing Then oTemplate = gfrmActiveChart.Chart.Template
        If oTemplate Is Nothing Then oTemplate = goChartTemplateMgr.DefaultTemplateObj
        ' The template is edited against the database at AppPath() & OTMDB, in the current mode.
        goChartTemplateMgr.EditTemplate(oTemplate, OTUtility2008.modAppUtils.AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuChart, goGlobals.Mode)
    End Sub

    ''' <summary>Shows or hides the focus list and checks View > Focus List to match.</summary>
    Public Sub ViewFocuslist() Implements INSToolbarExecute.ViewFocuslist
        ' This is a toggle; the menu check is read back from FLVisible after the set, so it shows
        ' the state actually taken.
        goOTProcessCallback.FLVisible = Not goOTProcessCallback.FLVisible
        If Not gmdiMain Is Nothing Then gmdiMain.mnuViewFLChecked = goOTProcessCallback.FLVisible
    End Sub

    Public Sub ViewToDo() Implements INSToolbarExecute.ViewToDo
        ' The False passed here is the command's argument.
        goOTProcessCallback.CmdRequest(enuCommandId.enuViewTODOList, False, enuProcessRequire.AllowOnlyOnce)
    End Sub

    Public Sub WindowsTile(ByVal nTile As Integer) Implements INSToolbarExecute.WindowsTile
        ' nTile carries a System.Windows.Forms.MdiLayout value as an Integer; for example, 0 is
        ' Cascade and 2 is TileVertical.
        If Not gmdiMain Is Nothing Then gmdiMain.Tile(CType(nTile, System.Windows.Forms.MdiLayout), True, False)
    End Sub

    Public Sub WindowsTileAuto(ByVal bLock As Boolean) Implements INSToolbarExecute.WindowsTileAuto
        If gmdiMain Is Nothing Then Exit Sub
        ' The lock is stored before Retile runs, so the retile already works under the new
        ' setting.
        gmdiMain.TileLock = bLock
        gmdiMain.Retile(False, False)
    End Sub

End Class

''' <summary>
''' The program's side of OTToolbars2008.INSToolbarsInfo (OTToolbars2008.modMain.goOTCallBack): the main window's
''' place, size and state, which the toolbars follow.
''' </summary>
Friend Class CToolbarsInfo
    Implements INSToolbarsInfo

    Public Sub FLMove(ByVal fLeft As Single, ByVal fTop As Single) Implements INSToolbarsInfo.FLMove
        ' DirectCast to COTProcessCallback reaches FLMove; it throws InvalidCastException if
        ' goOTProcessCallback holds another type.
        DirectCast(goOTProcessCallback, COTProcessCallback).FLMove(fLeft, fTop)
    End Sub

    Public Property FLVisible() As Boolean Implements INSToolbarsInfo.FLVisible
        Get
            Return goOTProcessCallback.FLVisible
        End Get
        Set(ByVal bVisible As Boolean)
            goOTProcessCallback.FLVisible = bVisible
        End Set
    End Property

    ''' <summary>
    ''' These MDI members read gmdiMain with no Nothing check, so they need the main window to
    ''' exist.
    ''' </summary>
    Public ReadOnly Property MDILeft() As Single Implements INSToolbarsInfo.MDILeft
        Get
            Return gmdiMain.Left
        End Get
    End Property

    Public ReadOnly Property MDITop() As Single Implements INSToolbarsInfo.MDITop
        Get
            Return gmdiMain.Top
        End Get
    End Property

    Public ReadOnly Property MDIWidth() As Single Implements INSToolbarsInfo.MDIWidth
        Get
            Return gmdiMain.Width
        End Get
    End Property

    Public ReadOnly Property MDIHeight() As Single Implements INSToolbarsInfo.MDIHeight
        Get
            Return gmdiMain.Height
        End Get
    End Property

    Public ReadOnly Property MDITitleHeight() As Single Implements INSToolbarsInfo.MDITitleHeight
        Get
            ' This is the system-wide caption height in pixels, not a measurement of the main
            ' window.
            Return System.Windows.Forms.SystemInformation.CaptionHeight
        End Get
    End Property

    Public ReadOnly Property MDIBorderWidth() As Single Implements INSToolbarsInfo.MDIBorderWidth
        Get
            ' This is the system's sizing-frame width in pixels, taken from the current display
            ' settings.
            Return System.Windows.Forms.SystemInformation.FrameBorderSize.Width
        End Get
    End Property

    Public ReadOnly Property MDIEnabled() As Boolean Implements INSToolbarsInfo.MDIEnabled
        Get
            Return gmdiMain.Enabled
        End Get
    End Property

    Public ReadOnly Property MDIMenuEnabled() As Boolean Implements INSToolbarsInfo.MDIMenuEnabled
        Get
            Return gmdiMain.MenuStripMain.Enabled
        End Get
    End Property

    Public ReadOnly Property MDIWindowState() As Integer Implements INSToolbarsInfo.MDIWindowState
        Get
            ' The FormWindowState is returned as an Integer: 0 is Normal, 1 is Minimized and 2 is
            ' Maximized.
            Return gmdiMain.WindowState
        End Get
    End Property

    Public ReadOnly Property MDIWindowHandle() As Integer Implements INSToolbarsInfo.MDIWindowHandle
        Get
            ' The handle is passed across as a 32-bit integer.
            Return gmdiMain.Handle.ToInt32
        End Get
    End Property

    Public Sub MDIRetile() Implements INSToolbarsInfo.MDIRetile
        gmdiMain.Retile(True, False)
    End Sub

    Public Sub MDISetModeBarStatus(ByVal bModeBarVisible As Boolean) Implements INSToolbarsInfo.MDISetModeBarStatus
        ' Only the View menu's check mark is set here; the mode bar's own visibility is not
        ' changed by this member.
        gmdiMain.mnuViewModeBar.Checked = bModeBarVisible
    End Sub

    Public ReadOnly Property MDISTBStatusBarTop() As Single Implements INSToolbarsInfo.MDISTBStatusBarTop
        Get
            Return gmdiMain.sbStatus.Top
        End Get
    End Property

    Public ReadOnly Property MDISTBStatusBarHeight() As Single Implements INSToolbarsInfo.MDISTBStatusBarHeight
        Get
            Return gmdiMain.sbStatus.Height
        End Get
    End Property

    Public Property MDISTBStatusBarVisible() As Boolean Implements INSToolbarsInfo.MDISTBStatusBarVisible
        Get
            Return gmdiMain.sbStatus.Visible
        End Get
        Set(ByVal bVisible As Boolean)
            gmdiMain.sbStatus.Visible = bVisible
        End Set
    End Property

    ''' <summary>The current chart-book page's charts are shown or hidden.</summary>
    Public Sub ShowChartBookCharts(ByVal bVisible As Boolean) Implements INSToolbarsInfo.ShowChartBookCharts
        ' This acts on the current tab's page only; other chart-book pages keep their visibility.
        If bVisible Then goChartBook.Page(goChartBook.CurrentTab).Show() Else goChartBook.Page(goChartBook.CurrentTab).Hide()
    End Sub

    Public ReadOnly Property Mode() As enuMode Implements INSToolbarsInfo.Mode
        Get
            ' This is the same global mode that ViewChartOptions passes to EditTemplate.
            Return goGlobals.Mode
        End Get
    End Property

End Class
