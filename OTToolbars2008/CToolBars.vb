Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The toolbars of the main window (goToolBars, created by OTCore2008 modStart once goToolbarExecute and
''' goOTCallBack are set). It creates the toolbar forms, docks them into the main window's tool pads
''' (mdiMain.InitToolPads) or lets them float, shows the ones the user chose that the current mode
''' allows (Redraw), keeps their places in the INI (CPersistToolBar), and is the main window's way to
''' update them (TB, INSToolbarUpdate).
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class CToolBars
    Implements INSToolbarUpdate

    ''' <summary>
    ''' The toolbar forms in creation order. It stays Nothing until the constructor gets that far,
    ''' and Redraw and CheckPosition exit while it is Nothing.
    ''' </summary>
    Private mcolForms As List(Of frmTBBase)
    ''' <summary>
    ''' Typed references to particular forms, picked out in the constructor. Each stays Nothing when
    ''' CreateToolbarForms returns no form of that type, and every member that forwards to one
    ''' checks for that first.
    ''' </summary>
    Private mfrmStrategy As frmTBStrategy
    Private mfrmBrokerage As frmTBBrokerage
    Private mfrmChartBook As frmTBChartBook
    Private mfrmPeriodicity As frmTBPeriodicity
    Private mnMode As enuMode = enuMode.STARTUP_MODE
    ''' <summary>
    ''' Starts True, so the first Redraw sends ModeChange to the mode bar and to every form, even
    ''' when the mode is still STARTUP_MODE.
    ''' </summary>
    Private mbModeChanged As Boolean = True

    ' State of the toolbars the main window reads back through TB
    Private mnPatternPower As enuPatternPower
    Private msQuickChartActiveSymbol As String = ""
    Private mbDrawingPropertiesEnabled As Boolean
    Private mbDrawingPointer As Boolean = True
    ''' <summary>
    ''' Nothing means the INI has not been read yet. The first Get loads the value and keeps it.
    ''' </summary>
    Private mbDrawingTBQuickClick As Boolean?
    ''' <summary>
    ''' ChartDateInitialize sets the bounds and puts the current TBO at the maximum.
    ''' </summary>
    Private mnChartDateTBOMin As Integer
    Private mnChartDateTBOMax As Integer
    Private mnChartDateTBO As Integer
    Private msChartDate As String = ""
    Private msAdvanceDate As String = ""
    ''' <summary>
    ''' Bounds that ChartPeriodsSetPeriod clamps mnChartPeriods into.
    ''' </summary>
    Private mnChartPeriodsMin As Integer
    Private mnChartPeriodsMax As Integer
    Private mnChartPeriods As Integer
    Private mnChartMonthsPeriodicity As enuPeriodicity
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    Private mbEOD As Boolean
    ''' <summary>
    ''' Starts as an empty array, not Nothing, so ChartBookSetTab can read Length before any
    ''' ChartBookClear.
    ''' </summary>
    Private masChartBookTabs() As String = New String() {}
    Private mbToDoRT As Boolean
    Private mbToDoExclamation As Boolean

    ''' <summary>
    ''' The INI, persistence and licence flags are set up before the forms are made. An exception is
    ''' logged when FilterNativeException accepts it; otherwise it passes to the caller.
    ''' </summary>
    Public Sub New()
        Dim sStack As String = String.Empty
        Try
            goIni = OTUtility2008.modMain.goGlobals.goIni
            goPersist = New CPersistToolBar(goIni)
            goSecurity = New CSecurity
            goSecurity.Initialize()

            mcolForms = CreateToolbarForms()
            For Each oForm As frmTBBase In mcolForms
                oForm.InitTBControls()
                ' The default order is the creation index (0, 1, 2 ...). goPersist.Load then
                ' replaces it with a saved Order when the INI has one.
                oForm.moToolBar.Order = mcolForms.IndexOf(oForm)
                goPersist.Load(oForm.TBName, oForm.moToolBar)
                If TypeOf oForm Is frmTBStrategy Then mfrmStrategy = CType(oForm, frmTBStrategy)
                If TypeOf oForm Is frmTBBrokerage Then mfrmBrokerage = CType(oForm, frmTBBrokerage)
                If TypeOf oForm Is frmTBChartBook Then mfrmChartBook = CType(oForm, frmTBChartBook)
                If TypeOf oForm Is frmTBPeriodicity Then mfrmPeriodicity = CType(oForm, frmTBPeriodicity)
            Next
            ' The fulcrum-line toolbar has no form in this list; only its saved place is loaded
            ' here.
            goPersist.Load(FL_TOOLBAR_NAME, goFLToolBar)

            ' The mode bar is kept outside mcolForms. SaveSettings does not save it, and Redraw
            ' lays it out on its own.
            gfrmTBRemote = New frmTBRemote
            gfrmTBRemote.InitTBControls()
            gfrmTBRemote.Visible = False

            InitToolPads()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>Asks the main window for its four tool pads (OTCore2008 mdiMain.InitToolPads).</summary>
    Private Sub InitToolPads()
        Dim oMDI As Object = CallbackMDIForm()
        ' Without a main window, gaoPicToolPad stays as it was, and Redraw floats every toolbar
        ' whose pad is missing.
        If oMDI Is Nothing Then Exit Sub
        ' One slot for each align value up to TB_ALIGN_RIGHT, indexed by align in Redraw and
        ' Place. The late-bound InitToolPads call fills the slots.
        ReDim gaoPicToolPad(enuTB_Align.TB_ALIGN_RIGHT)
        oMDI.InitToolPads(gaoPicToolPad)
    End Sub

    ''' <summary>Itself: the main window updates the toolbars through goToolBars.TB.</summary>
    Public ReadOnly Property TB() As CToolBars
        Get
            Return Me
        End Get
    End Property

    Friend ReadOnly Property Forms() As List(Of frmTBBase)
        Get
            Return mcolForms
        End Get
    End Property

    Public Property ButtonSize() As enuTB_Size
        Get
            ' Read from the INI on every access, with no cache. Setting it does not lay the
            ' toolbars out again.
            Return goPersist.ButtonSize
        End Get
        Set(ByVal nSize As enuTB_Size)
            goPersist.ButtonSize = nSize
        End Set
    End Property

    ''' <summary>The mode bar (frmTBRemote) on the left side of the main window.</summary>
    Public Property ModeBarVis() As Boolean
        Get
            Return goPersist.ModeBarVisible
        End Get
        Set(ByVal bVisible As Boolean)
            ' Saved first, then the main window is told, then Redraw lays out the pads with the
            ' new state.
            goPersist.ModeBarVisible = bVisible
            If goOTCallBack IsNot Nothing Then goOTCallBack.MDISetModeBarStatus(bVisible)
            Redraw()
        End Set
    End Property

    ''' <summary>Drawing tools act on one click (True) or stay selected until switched back to the pointer.</summary>
    ''' <remarks>Read from the settings once; Tools > Options saves the key, and the session takes its value here.</remarks>
    Public Property DrawingTBQuickClick() As Boolean
        Get
            If goIni Is Nothing Then Return False
            If mbDrawingTBQuickClick Is Nothing Then mbDrawingTBQuickClick = goIni.LoadData(CPersistToolBar.INI_SECT_TOOLBARS, "DrawingTBQuickClick", False)
            Return mbDrawingTBQuickClick.Value
        End Get
        Set(ByVal bValue As Boolean)
            ' Changes only this session's value; the INI key is left as it is.
            mbDrawingTBQuickClick = bValue
        End Set
    End Property

    Public Sub SaveSettings()
        ' Saves each form's layout and then the fulcrum-line toolbar. The mode bar's visibility is
        ' saved by the ModeBarVis setter instead.
        For Each oForm As frmTBBase In mcolForms
            goPersist.Save(oForm.TBName, oForm.moToolBar)
        Next
        goPersist.Save(FL_TOOLBAR_NAME, goFLToolBar)
    End Sub

    ''' <summary>
    ''' Lays the toolbars out again: each shown toolbar the mode allows goes to its pad, in order, or
    ''' floats at its place; the others are hidden. Pads get the depth of their toolbars.
    ''' </summary>
    Public Sub Redraw()
        Dim sStack As String = String.Empty
        Dim nMode As enuMode
        Dim nSize As enuTB_Size
        Dim nAlign As enuTB_Align
        Dim anDepth(enuTB_Align.TB_ALIGN_RIGHT) As Integer
        Dim anOffset(enuTB_Align.TB_ALIGN_RIGHT) As Integer
        Dim colDocked As New List(Of frmTBBase)
        Dim oSize As System.Drawing.Size
        Dim bMenuEnabled As Boolean

        Try
            ' The toolbars live in the main window: nothing to lay out before it has registered.
            If mcolForms Is Nothing OrElse goOTCallBack Is Nothing Then Exit Sub
            nMode = CallbackMode()
            ' mbModeChanged may already be True from construction, so it is only ever raised here,
            ' never cleared.
            If nMode <> mnMode Then mbModeChanged = True
            mnMode = nMode
            nSize = ButtonSize
            bMenuEnabled = CallbackMenuEnabled()

            If mbModeChanged Then gfrmTBRemote.ModeChange(nMode)
            For Each oForm As frmTBBase In mcolForms
                If mbModeChanged Then oForm.ModeChange(nMode)
                ' Menu enablement is passed to every form on each Redraw, while ModeChange goes
                ' out only when the mode changed.
                oForm.SyncMenuEnabled(bMenuEnabled)
            Next
            mbModeChanged = False
            ' Sorts a copy, so mcolForms keeps creation order. List.Sort is not stable, so
            ' toolbars with equal Order can come out in either order.
            colDocked.AddRange(mcolForms)
            colDocked.Sort(Function(a As frmTBBase, b As frmTBBase) a.moToolBar.Order.CompareTo(b.moToolBar.Order))

            ' The mode bar first: the left pad starts with it
            If ModeBarVis Then
                ' The mode bar always uses the icon-and-text vertical layout at offset 0. Left-pad
                ' toolbars stack below it, and the left pad is at least as deep as its width.
                oSize = gfrmTBRemote.moToolBar.Arrange(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_VERT)
                Place(gfrmTBRemote, enuTB_Align.TB_ALIGN_LEFT, 0, oSize)
                anOffset(enuTB_Align.TB_ALIGN_LEFT) = oSize.Height
                anDepth(enuTB_Align.TB_ALIGN_LEFT) = oSize.Width
            Else
                gfrmTBRemote.Hide()
            End If

            For Each oForm As frmTBBase In colDocked
                With oForm.moToolBar
                    nAlign = .Align
                    ' A toolbar the user hid, or one the mode does not allow, is hidden without
                    ' any change to its stored Align.
                    If Not .Visible OrElse Not .Allowed(nMode) Then
                        oForm.Hide()
                        Continue For
                    End If
                    ' A pad the mode forbids makes the toolbar float for this layout only. Align
                    ' is kept, so the toolbar goes back to its pad in a mode that allows it.
                    If Not .AllowedAt(nMode, nAlign) Then nAlign = enuTB_Align.TB_FLOATING
                    oSize = .Arrange(nSize, .OrientationAt(nSize, nAlign))
                    oForm.ResizeTB()
                    ' Also floats when the main window supplied no pad for this align.
                    If nAlign = enuTB_Align.TB_FLOATING OrElse gaoPicToolPad Is Nothing OrElse gaoPicToolPad(nAlign) Is Nothing Then
                        Place(oForm, enuTB_Align.TB_FLOATING, 0, oSize)
                    Else
                        Place(oForm, nAlign, anOffset(nAlign), oSize)
                        ' Side pads stack toolbars downwards and top and bottom pads stack them
                        ' across. For example, 200x28 and 150x28 on the top pad put the second at
                        ' x = 200 and give the pad a depth of 28.
                        If nAlign = enuTB_Align.TB_ALIGN_LEFT Or nAlign = enuTB_Align.TB_ALIGN_RIGHT Then
                            anOffset(nAlign) += oSize.Height
                            anDepth(nAlign) = System.Math.Max(anDepth(nAlign), oSize.Width)
                        Else
                            anOffset(nAlign) += oSize.Width
                            anDepth(nAlign) = System.Math.Max(anDepth(nAlign), oSize.Height)
                        End If
                    End If
                    .UpdateToolTips()
                End With
            Next

            If gaoPicToolPad IsNot Nothing Then
                ' Every pad from TB_ALIGN_TOP to TB_ALIGN_RIGHT is resized. A pad that got no
                ' toolbar keeps depth 0.
                For nAlign = enuTB_Align.TB_ALIGN_TOP To enuTB_Align.TB_ALIGN_RIGHT
                    If gaoPicToolPad(nAlign) IsNot Nothing Then gaoPicToolPad(nAlign).SetPadSize(anDepth(nAlign))
                Next
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>Puts a toolbar into its pad at nOffset, or floats it at its own place over the main window.</summary>
    Private Sub Place(ByVal oForm As frmTBBase, ByVal nAlign As enuTB_Align, ByVal nOffset As Integer, ByVal oSize As System.Drawing.Size)
        Dim oPad As System.Windows.Forms.Control = Nothing

        If nAlign <> enuTB_Align.TB_FLOATING AndAlso gaoPicToolPad IsNot Nothing AndAlso gaoPicToolPad(nAlign) IsNot Nothing Then
            oPad = gaoPicToolPad(nAlign).PadControl
        End If

        If oPad Is Nothing Then
            ' A floating form is detached, made top-level, given its name as caption and put at
            ' its saved screen place. Owning it by the main window keeps it above that window.
            If oForm.Parent IsNot Nothing Then oForm.Parent = Nothing
            If Not oForm.TopLevel Then oForm.TopLevel = True
            oForm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            oForm.Text = oForm.TBName
            oForm.ClientSize = oSize
            oForm.Location = New System.Drawing.Point(CInt(oForm.moToolBar.Left), CInt(oForm.moToolBar.Top))
            If oForm.Owner Is Nothing Then oForm.Owner = CallbackMDIForm()
        Else
            ' TopLevel must be False before Parent is set to a control, or WinForms throws.
            If oForm.TopLevel Then oForm.TopLevel = False
            oForm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            oForm.Parent = oPad
            oForm.ClientSize = oSize
            ' The offset runs along the pad: downwards on the side pads, across on the top and
            ' bottom pads.
            If nAlign = enuTB_Align.TB_ALIGN_LEFT Or nAlign = enuTB_Align.TB_ALIGN_RIGHT Then
                oForm.Location = New System.Drawing.Point(0, nOffset)
            Else
                oForm.Location = New System.Drawing.Point(nOffset, 0)
            End If
        End If
        oForm.Show()
    End Sub

    ''' <summary>After the main window moved or changed size: floating toolbars that left the screen come back, then Redraw.</summary>
    Public Sub CheckPosition()
        Dim oArea As System.Drawing.Rectangle
        If mcolForms Is Nothing Then Exit Sub
        For Each oForm As frmTBBase In mcolForms
            ' Only floating forms are top-level. Their current places are recorded first so that
            ' user moves survive Redraw. A form outside its screen's working area goes to that
            ' area's top-left corner.
            If oForm.TopLevel AndAlso oForm.Visible Then
                oForm.moToolBar.Left = oForm.Left
                oForm.moToolBar.Top = oForm.Top
                oArea = System.Windows.Forms.Screen.GetWorkingArea(oForm)
                If Not oArea.IntersectsWith(oForm.Bounds) Then
                    oForm.moToolBar.Left = oArea.Left
                    oForm.moToolBar.Top = oArea.Top
                End If
            End If
        Next
        Redraw()
    End Sub

    Public Property PatternPower() As enuPatternPower
        Get
            Return mnPatternPower
        End Get
        Set(ByVal nPower As enuPatternPower)
            mnPatternPower = nPower
        End Set
    End Property

    ''' <summary>The strategy chosen on the Strategies toolbar ("All Strategies" for all).</summary>
    Public Property StrategiesStrategy() As String
        Get
            If mfrmStrategy Is Nothing Then Return ""
            Return mfrmStrategy.Strategy
        End Get
        Set(ByVal sStrategy As String)
            If mfrmStrategy IsNot Nothing Then mfrmStrategy.Strategy = sStrategy
        End Set
    End Property

    Public Property QuickChartActiveSymbol() As String
        Get
            Return msQuickChartActiveSymbol
        End Get
        Set(ByVal sSymbol As String)
            msQuickChartActiveSymbol = sSymbol
        End Set
    End Property

    Public Property DrawingPropertiesEnabled() As Boolean
        Get
            Return mbDrawingPropertiesEnabled
        End Get
        Set(ByVal bEnabled As Boolean)
            mbDrawingPropertiesEnabled = bEnabled
        End Set
    End Property

    Public ReadOnly Property DrawingPointer() As Boolean
        Get
            Return mbDrawingPointer
        End Get
    End Property

#Region "INSToolbarUpdate"

    Public Sub ShowToolbarsForm() Implements INSToolbarUpdate.ShowToolbarsForm
        If gfrmToolbars Is Nothing OrElse gfrmToolbars.IsDisposed Then gfrmToolbars = New frmToolBars
        gfrmToolbars.Initialize(Me)
        gfrmToolbars.ShowDialog(CallbackMDIForm())
        ' Laid out again once the dialog is closed: its OK laid the toolbars out while the dialog kept the main window (and so their buttons) disabled.
        Redraw()
    End Sub

    Public Sub AdvanceDateSetDate(ByVal sDate As String) Implements INSToolbarUpdate.AdvanceDateSetDate
        msAdvanceDate = sDate
    End Sub

    Public Sub BrokerConnectionStatus(ByVal bConnected As Boolean, ByVal bPaperBased As Boolean) Implements INSToolbarUpdate.BrokerConnectionStatus
        If mfrmBrokerage IsNot Nothing Then mfrmBrokerage.ConnectionStatus(bConnected, bPaperBased)
    End Sub

    Public Sub BrokerNotificationsAlert(ByVal bEnable As Boolean) Implements INSToolbarUpdate.BrokerNotificationsAlert
        If mfrmBrokerage IsNot Nothing Then mfrmBrokerage.NotificationsAlert(bEnable)
    End Sub

    Public Sub BrokerageInitializeBrokerList(ByRef asBrokers() As String, ByVal sSelectedBroker As String, ByVal bConnected As Boolean, ByVal bPaperBased As Boolean) Implements INSToolbarUpdate.BrokerageInitializeBrokerList
        If mfrmBrokerage IsNot Nothing Then mfrmBrokerage.InitializeBrokerList(asBrokers, sSelectedBroker, bConnected, bPaperBased)
    End Sub

    Public Sub ChartBookClear() Implements INSToolbarUpdate.ChartBookClear
        masChartBookTabs = New String() {}
    End Sub

    Public Sub ChartBookSetTab(ByVal nTab As Integer, ByVal sCaption As String) Implements INSToolbarUpdate.ChartBookSetTab
        ' Grows the array to fit nTab and keeps the existing captions. With 2 tabs and nTab = 4,
        ' the length becomes 5 and entries 2 and 3 stay Nothing. The whole array then goes to the
        ' form.
        If nTab >= masChartBookTabs.Length Then ReDim Preserve masChartBookTabs(nTab)
        masChartBookTabs(nTab) = sCaption
        If mfrmChartBook IsNot Nothing Then mfrmChartBook.SetTabs(masChartBookTabs, nTab)
    End Sub

    Public Sub ChartBookSetNumTabs(ByVal nNumTabs As Integer) Implements INSToolbarUpdate.ChartBookSetNumTabs
        ' Cuts or extends the array to nNumTabs entries; 0 gives an empty array.
        ReDim Preserve masChartBookTabs(nNumTabs - 1)
    End Sub

    Public Sub ChartDateInitialize(ByVal nTBOMin As Integer, ByVal nTBOMax As Integer) Implements INSToolbarUpdate.ChartDateInitialize
        mnChartDateTBOMin = nTBOMin
        mnChartDateTBOMax = nTBOMax
        mnChartDateTBO = nTBOMax
    End Sub

    Public Sub ChartDateSetTBO(ByVal nTBO As Integer, ByVal sDate As String) Implements INSToolbarUpdate.ChartDateSetTBO
        mnChartDateTBO = nTBO
        msChartDate = sDate
    End Sub

    ''' <summary>True when the chart date toolbar stands on the last bar.</summary>
    Public Function ChartDateIsAtMaximum() As Boolean Implements INSToolbarUpdate.ChartDateIsAtMaximum
        ' A TBO beyond the maximum also counts as at the maximum.
        Return mnChartDateTBO >= mnChartDateTBOMax
    End Function

    Public Sub ChartMonthsReset() Implements INSToolbarUpdate.ChartMonthsReset
        mnChartMonthsPeriodicity = mnPeriodicity
    End Sub

    Public Sub ChartMonthsSetTimeFrame(ByVal nPeriodicity As enuPeriodicity) Implements INSToolbarUpdate.ChartMonthsSetTimeFrame
        mnChartMonthsPeriodicity = nPeriodicity
    End Sub

    Public Sub ChartPeriodsInitialize(ByVal nPeriodsMin As Integer, ByVal nPeriodsMax As Integer) Implements INSToolbarUpdate.ChartPeriodsInitialize
        mnChartPeriodsMin = nPeriodsMin
        mnChartPeriodsMax = nPeriodsMax
    End Sub

    Public Sub ChartPeriodsSetPeriod(ByVal nPeriods As Integer) Implements INSToolbarUpdate.ChartPeriodsSetPeriod
        ' With min 10 and max 500, 600 gives 500 and 3 gives 10. If max is below min, the upper
        ' bound is raised to min, so every value gives min.
        mnChartPeriods = System.Math.Min(System.Math.Max(nPeriods, mnChartPeriodsMin), System.Math.Max(mnChartPeriodsMax, mnChartPeriodsMin))
    End Sub

    Public Sub DrawingSwitchtoPointer() Implements INSToolbarUpdate.DrawingSwitchtoPointer
        mbDrawingPointer = True
    End Sub

    ''' <summary>Keeps the fulcrum-line toolbar's place (it floats) for the next session.</summary>
    Public Sub FLRecordPosition(ByVal fLeft As Single, ByVal fTop As Single) Implements INSToolbarUpdate.FLRecordPosition
        goFLToolBar.Left = fLeft
        goFLToolBar.Top = fTop
        ' Saved at once, while the other toolbars are saved only by SaveSettings.
        If goPersist IsNot Nothing Then goPersist.Save(FL_TOOLBAR_NAME, goFLToolBar)
    End Sub

    Public Sub PeriodicityFillPeriodNameComboBox(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager, ByVal nSelectPeriodicity As enuPeriodicity, ByVal nSelectCompression As Integer, ByVal bEOD As Boolean) Implements INSToolbarUpdate.PeriodicityFillPeriodNameComboBox
        mnPeriodicity = nSelectPeriodicity
        ' CShort throws OverflowException for compressions outside the Short range.
        mnCompression = CShort(nSelectCompression)
        mbEOD = bEOD
    End Sub

    Public Sub PeriodicitySetPeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSToolbarUpdate.PeriodicitySetPeriodicityCompression
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        If mfrmPeriodicity IsNot Nothing Then mfrmPeriodicity.SetPeriodicity(nPeriodicity)
    End Sub

    Public Sub RemoteDisplay(ByVal nButtonSize As Integer) Implements INSToolbarUpdate.RemoteDisplay
        ' The button size is saved before the ModeBarVis setter runs Redraw, so that layout
        ' already uses the new size.
        ButtonSize = CType(nButtonSize, enuTB_Size)
        ModeBarVis = True
    End Sub

    Public Sub RemoteHide() Implements INSToolbarUpdate.RemoteHide
        ModeBarVis = False
    End Sub

    Public Sub StrategiesInitialize(ByRef asStrategies() As String, ByVal sDefaultStrategy As String, ByVal bSelectDefaultStrategy As Boolean) Implements INSToolbarUpdate.StrategiesInitialize
        If mfrmStrategy IsNot Nothing Then mfrmStrategy.Initialize(asStrategies, sDefaultStrategy, bSelectDefaultStrategy)
    End Sub

    Public Sub ViewsSetToDoStatus(ByVal bRT As Boolean, ByVal bExclamation As Boolean) Implements INSToolbarUpdate.ViewsSetToDoStatus
        mbToDoRT = bRT
        mbToDoExclamation = bExclamation
    End Sub

#End Region

End Class
