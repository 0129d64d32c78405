' Hosts one chart control as a child window of the main window and passes most of its properties
' and commands straight through to that control. Activation, deactivation, the WM_SETFOCUS hook
' and closing keep three shared globals in step: gfrmActiveChart, gmdiMain.ChartHasFocus and the
' toolbar's QuickChartActiveSymbol. Load fills the control from the global periodicity,
' compression and a 60-bar count, which the SymbolObject setter later replaces with the callback's
' ChartDays. In openQCharts mode the active-chart globals are left alone. Most members wrap their
' work in a Try whose filtered Catch logs the error.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports AlbeTix
Imports OTProcess2008
Imports OTToolbars2008.modMain
Imports OTUtility2008.modMain

''' <summary>
''' ComClass publishes the form to COM under the three identifiers below. COM callers that are
''' already registered find the class by these values, so they must stay fixed.
''' </summary>
<ComClass(frmChart.ClassId, frmChart.InterfaceId, frmChart.EventsId)> _
Public Class frmChart
    Implements IWindowInfo
#Region "API Definitions"
    Public Const ClassId As String = "2E13D937-7669-48f1-B039-572B2714F829"
    Public Const InterfaceId As String = "78E4A2E7-167B-45d3-8B3F-06CCAD7BA9CA"
    Public Const EventsId As String = "58BBED0F-2A08-4bf2-AAFE-F4056EC6B189"
#End Region


#Region "Dimensions"

    ''' <summary>
    ''' When False, Form_Activate skips its active-chart bookkeeping, including the deferred call
    ''' from WndProc. Form_Load still marks the chart active regardless of this flag.
    ''' </summary>
    Private mbRaiseActivateEvent As Boolean = True


#End Region

    ''' <summary>
    ''' Mirrors the control's title into the form caption, then reapplies the control box rule:
    ''' hidden in CECIS mode and shown in every other mode.
    ''' </summary>
    Private Sub ctlChart_TitleChanged(ByVal sTitle As String) Handles mctlChart.TitleChanged

        ' Stays local to this handler; the filter receives it and LogError appends it after the
        ' native stack header.
        Dim sThisProcedure As String = String.Empty

        Try

            Text = sTitle

            ' iREo test will fail if form scale changes. Regardles of bug 1369
            ShowMinMaxButton(goGlobals.Mode <> enuMode.CECIS)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            ' Only exceptions for which FilterNativeException returns True are caught here; any
            ' other exception propagates out of the handler unlogged. Event handlers pass True as
            ' LogError's last argument, and the public members below pass False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try

    End Sub

    Private Sub Form_Activate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        Dim sThisProcedure As String = String.Empty

        Try

            ' Both operands are always evaluated because And does not short-circuit. Either
            ' openQCharts mode or a False flag leaves the globals untouched.
            If goGlobals.Mode <> enuMode.openQCharts And mbRaiseActivateEvent Then

                gfrmActiveChart = Me


                ' If the control is gone, the toolbar keeps whatever symbol it last showed.
                If Not mctlChart Is Nothing Then
                    goToolBars.TB.QuickChartActiveSymbol = mctlChart.Symbol
                End If

                gmdiMain.ChartHasFocus = True 'Set the bChartHasFocus Boolean
                ' SetupChartControls runs last, so by the time it is called the globals already
                ' describe this chart.
                goOTProcessCallback.SetupChartControls()

            End If

            ' iREo test will fail if form scale changes. Regardles of bug 1369
            ShowMinMaxButton(goGlobals.Mode <> enuMode.CECIS)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try

    End Sub


    Private Sub Form_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

        Dim sThisProcedure As String = String.Empty

        Try

            ' A deactivation that leaves this chart the main window's active child (Mono deactivates it while
            ' a menu of the main window is open) keeps it the active chart; one that comes after another chart
            ' took the activation (Mono's order) leaves that one active.
            If Not gmdiMain Is Nothing AndAlso gmdiMain.ActiveMdiChild Is Me Then Exit Sub
            If Not gfrmActiveChart Is Nothing AndAlso Not gfrmActiveChart Is Me Then Exit Sub

            ' Example: chart A is active and the user clicks chart B. If B's Activated runs first,
            ' gfrmActiveChart is B and A exits at the check above. Only when this chart is still
            ' the active one, or none is, do the globals get cleared.
            gfrmActiveChart = Nothing
            goToolBars.TB.QuickChartActiveSymbol = ""

            gmdiMain.ChartHasFocus = False


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, True)
        End Try


    End Sub

    ''' <summary>
    ''' Mono gives the focus (WM_SETFOCUS) to a chart brought to the front (its title bar, its chart area, Window > its
    ''' name, OpenChart's Activate) but raises no Activated for it when that focus goes straight on to a control in it; the
    ''' chart is then activated here once, after the activation, unless its Activated has made it the active chart.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The base handler runs first, so any Activated that the message raises has already
        ' updated gfrmActiveChart before the check.
        MyBase.WndProc(m)
        ' &H7 is WM_SETFOCUS. BeginInvoke posts the test to run after the current message
        ' finishes, so it sees the settled active child. The lambda rechecks both conditions, so a
        ' chart that Activated has already made active is not activated twice. IsHandleCreated is
        ' required because BeginInvoke fails on a control that has no handle.
        If m.Msg = &H7 AndAlso Not gmdiMain Is Nothing AndAlso gmdiMain.IsHandleCreated Then gmdiMain.BeginInvoke(Sub() If gmdiMain.ActiveMdiChild Is Me AndAlso Not gfrmActiveChart Is Me Then Form_Activate(Me, EventArgs.Empty))
    End Sub

    Private Sub Form_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim sThisProcedure As String = String.Empty

        Try

            ' Key code and modifier bits are passed as plain integers. For example, Ctrl+F arrives
            ' as 70 and 131072 (Keys.Control).
            goOTProcessCallback.frmFocusListCheckKeyDown(CInt(e.KeyCode), CInt(e.Modifiers))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try

    End Sub

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sThisProcedure As String = String.Empty

        Try

            ' Periodicity and compression are applied before the bar count is set.
            mctlChart.PeriodicityCompression( _
                    goGlobals.MainPeriodicity, _
                    goGlobals.MainCompression)

            ' 60 also serves as a marker. The SymbolObject setter treats a count still at 60 as
            ' unset and replaces it.
            mctlChart.NumBarsDisplayed = 60

            If goGlobals.Mode <> enuMode.openQCharts Then
                gfrmActiveChart = Me
                gmdiMain.ChartHasFocus = True 'Set the bChartHasFocus Boolean
                ' No symbol has been assigned yet, so the toolbar symbol is cleared rather than
                ' read from the control.
                goToolBars.TB.QuickChartActiveSymbol = ""
            End If


            ' The two mode checks are independent, but the modes are distinct, so at most one
            ' window state is applied.
            If goGlobals.Mode = enuMode.about Then
                WindowState = FormWindowState.Maximized
            End If

            If goGlobals.Mode = enuMode.openQCharts Then
                WindowState = FormWindowState.Minimized
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try

    End Sub

    Private Sub Form_QueryUnload(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        Dim sThisProcedure As String = String.Empty

        Try

            ' Only user-initiated closes are handled here. Closes for other reasons, such as the
            ' main form closing or an application exit, neither hide nor retile.
            If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
                If goGlobals.Mode = enuMode.about Then
                    ' In about mode the user cannot close the chart at all.
                    e.Cancel = True
                Else
                    ' e.Cancel stays False on this path, so the close continues into FormClosed.
                    ' The form is already hidden when the main window retiles.
                    Me.Hide()
                    gmdiMain.Retile(False, False)
                End If
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try

    End Sub

    Private Sub Form_Unload(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        Dim sThisProcedure As String = String.Empty

        Try

            ' The globals are cleared unconditionally, whichever chart was active, before the
            ' control is torn down.
            gfrmActiveChart = Nothing
            gmdiMain.ChartHasFocus = False
            goToolBars.TB.QuickChartActiveSymbol = ""
            mctlChart.Destruct()
            Me.Hide()

            ' Runs after Destruct and Hide, once this chart no longer counts as active or visible.
            goOTProcessCallback.SetupChartControls() 'TFS #26889

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, True)
        End Try


    End Sub

#Region "IWindowInfo"

    ''' <summary>
    ''' The window handle is narrowed to Integer with ToInt32.
    ''' </summary>
    Private ReadOnly Property IWindowInfo_Handle() As Integer Implements IWindowInfo.Handle
        Get
            Return Me.Handle.ToInt32()
        End Get
    End Property

    ''' <summary>
    ''' This and the following IWindowInfo members report the form's outer bounds in pixels.
    ''' </summary>
    Private ReadOnly Property IWindowInfo_Height() As Integer Implements IWindowInfo.Height
        Get
            Return Me.Height
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Left() As Integer Implements IWindowInfo.Left
        Get
            Return Me.Left
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Top() As Integer Implements IWindowInfo.Top
        Get
            Return Me.Top
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Width() As Integer Implements IWindowInfo.Width
        Get
            Return Me.Width
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Marked obsolete so that .NET callers get a compiler warning; COM clients still reach it
    ''' through the _frmChart interface.
    ''' </summary>
    <Obsolete("To be called from VB6 only")> _
    Public Sub ShowVB6() Implements _frmChart.ShowVB6
        'This shows the form as non modal.

        Dim sThisProcedure As String = String.Empty

        Try

            ' MdiParent is set before Show, so the form opens as a child inside the main window
            ' rather than as a top-level window.
            Me.MdiParent = CType(gmdiMain, Form)

            Me.Show()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
        End Try

    End Sub

    ''' <summary>
    ''' iREo test will fail if form scale changes. Regardles of bug 1369
    ''' </summary>
    Friend Sub ShowMinMaxButton(ByVal bShow As Boolean)

        ' ControlBox governs the whole caption button set and the system menu, not just minimize
        ' and maximize.
        Me.ControlBox = bShow

    End Sub

    ''' <summary>
    ''' Changing this flag takes effect at the next activation; it does not undo state that an
    ''' earlier activation already set.
    ''' </summary>
    Public Property RaiseActivateEvent() As Boolean
        Get
            Dim sThisProcedure As String = String.Empty

            Try

                Return mbRaiseActivateEvent
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                ' When an exception is caught and logged, the getter falls off its end and returns
                ' the type's default value: False here, 0 for numbers and Nothing for objects and
                ' strings.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
        Set(ByVal bRaiseActivateEvent As Boolean)

            mbRaiseActivateEvent = bRaiseActivateEvent

        End Set
    End Property

    ''' <summary>
    ''' Chart end date to be used for end of day calc... 
    ''' </summary>
    Public Property ChartDate() As Date
        Get
            Dim sThisProcedure As String = String.Empty

            Try

                Return mctlChart.RightDate

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            ' The setter has no Try, so any exception from the control reaches the caller.
            mctlChart.RightDate = dDate
        End Set
    End Property

    ''' <summary>
    ''' Last bar (based on data) 
    ''' </summary>
    Public ReadOnly Property LastBarDate() As Date
        Get
            Dim sThisProcedure As String = String.Empty

            Try

                ' Here a caught error yields Date's default value rather than a real bar date.
                Return mctlChart.LastBarDate

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Number of bars being displayed.
    ''' </summary>
    Public Property ChartDays() As Integer
        Get
            Dim sThisProcedure As String = String.Empty

            Try
                ' The count the control currently shows, which can be smaller than NumBars.
                Return mctlChart.NumBarsDisplayed

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
        Set(ByVal nBars As Integer)

            ' Setting this to exactly 60 makes the next SymbolObject assignment overwrite it with
            ' ChartDays.
            mctlChart.NumBarsDisplayed = nBars

        End Set
    End Property

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                ' Periodicity and Compression are read back from the control, so they reflect the
                ' last PeriodicityCompression call, not the globals.
                Return mctlChart.Periodicity

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property Compression() As Short
        Get
            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.Compression
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Number of bars.
    ''' </summary>
    Public ReadOnly Property NumBars() As Integer
        Get
            Dim sThisProcedure As String = String.Empty

            Try
                ' The bar count comes from the control, not from TotalBars' trade-period
                ' calculation.
                Return mctlChart.NumBars

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Offset of first date in chart... 
    ''' </summary>
    Public ReadOnly Property FirstDateOffset() As Integer
        Get
            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.FirstDateOffset

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chart object.
    ''' </summary>
    Public ReadOnly Property Chart() As CChart
        Get
            Dim sThisProcedure As String = String.Empty
            Try
                ' Chart, ctlChart, oSID, Symbol, Country, Exchange and SymbolType all read the
                ' current control on each call, so they follow symbol changes without caching.
                Return mctlChart.Chart

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chart control object.
    ''' </summary>
    Public ReadOnly Property ctlChart() As ctlChart
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Command and indicator factory to be installed into the chart. 
    ''' </summary>
    Public ReadOnly Property oSID() As ctlSID
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.oSID

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Quick handle to current symbol on chart.
    ''' </summary>
    Public ReadOnly Property Symbol() As String
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.Symbol

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Quick handle to Country of the Symbol in current chart
    ''' </summary>
    Public ReadOnly Property Country() As String
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.Country

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Quick handle to Exchange of the Symbol in current chart
    ''' </summary>
    Public ReadOnly Property Exchange() As String
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.Exchange

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Quick handle to current symbol type on chart.
    ''' </summary>
    Public ReadOnly Property SymbolType() As enuSymbolType
        Get

            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.SymbolType

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chart symbol object.
    ''' </summary>
    Public Property SymbolObject() As CSymbol
        Get
            Dim sThisProcedure As String = String.Empty

            Try
                Return mctlChart.SymbolObject

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)

            End Try
        End Get

        Set(ByVal oSymbol As CSymbol)
            ' A bar count still at 60, whether set by Form_Load or chosen by the user, is replaced
            ' before the symbol loads. Example: ChartDays 250 gives 250 bars for the new symbol.
            ' Any other count is kept.
            If mctlChart.NumBarsDisplayed = 60 Then
                mctlChart.NumBarsDisplayed = CInt(goOTProcessCallback.ChartDays)
            End If

            Me.mctlChart.SymbolObject = oSymbol

            ' The chart date is updated only after the control holds the new symbol.
            goOTProcessCallback.UpdateChartDate() ' Bug # 1121
        End Set

    End Property
    ''' <summary>
    ''' Number of trade bars from the first chart date to the market date.
    ''' </summary>
    Public ReadOnly Property TotalBars() As Integer
        Get
            Dim sThisProcedure As String = String.Empty
            Dim lNumBars As Integer
            Dim dMarketDate As Date
            Dim dFirstDate As Date
            Dim oSymbol As CSymbol
            Dim oTP As INSTradePeriodPC

            Try

                oSymbol = mctlChart.SymbolObject

                ' Or evaluates both sides. A missing symbol or a missing trade period falls back
                ' to the default period for the global periodicity and compression.
                If oSymbol Is Nothing Or mctlChart.TP Is Nothing Then
                    oTP = goTradePeriodMgr.DefaultTP(goGlobals.MainPeriodicity, _
                            goGlobals.MainCompression)
                Else
                    oTP = mctlChart.TP
                End If

                dMarketDate = CProcessUtils.GetMarketDateTP(oTP)
                dFirstDate = mctlChart.FirstDate

                ' A date on or before 1/1/1970, such as Date's default value, yields 0 rather than
                ' counting bars from a meaningless start.
                If dMarketDate > #1/1/1970# And dFirstDate > #1/1/1970# Then
                    ' Counts the trade bars of the chosen period from the chart's first date up to
                    ' the market date.
                    lNumBars = oTP.NumTradeBarsBetween(dFirstDate, dMarketDate)

                Else
                    lNumBars = 0

                End If

                Return lNumBars

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chart time object (attached to current priceable for symbol).
    ''' </summary>
    Public ReadOnly Property TP() As INSTradePeriodPC
        Get
            Dim sThisProcedure As String = String.Empty
            Try
                Return mctlChart.TP

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sThisProcedure, False)
            End Try
        End Get
    End Property

    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements _frmChart.PeriodicityCompression

        Dim sThisProcedure As String = String.Empty

        Try
            ' Forwards unchanged to the control. Unlike Form_Load, it does not reset the bar
            ' count.
            mctlChart.PeriodicityCompression(nPeriodicity, nCompression)


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, False)
        End Try
    End Sub

    Public Sub PrintChart() Implements _frmChart.PrintChart

        Dim sThisProcedure As String = String.Empty

        Try
            ' The control receives True in every mode except openQCharts.
            mctlChart.PrintChart(goGlobals.Mode <> enuMode.openQCharts)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads chart data.
    ''' </summary>
    Public Sub ReLoad() Implements _frmChart.ReLoad

        Dim sThisProcedure As String = String.Empty

        Try
            mctlChart.ReLoad()

            ' Runs after the reload completes, so the chart controls are set up against the
            ' reloaded data.
            goOTProcessCallback.SetupChartControls() 'TFS #26889
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sThisProcedure)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sThisProcedure, False)
        End Try


    End Sub

End Class
