Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTEditor2008
Imports OTGraphs2008
Imports OTIndicators2008
Imports OTPatternEngine2008
Imports OTProcess2008
Imports OTToolbars2008
Imports OTUtility2008
Imports OTVotingEngine2008

<ComClass("AA84F262-30F4-46a1-AF67-10B278FE2299", "5D997535-8AC1-4c70-91C6-39B8CFE3305A", "F9CE2764-20BF-4262-AE9F-942A82714C5E")> _
Partial Public Class ctlChart
    Implements IOTDataNotify
    Implements IOTAnalyzeNotify


    ''' <summary>
    ''' INI section name; nothing in this class reads or writes it.
    ''' </summary>
    Private Const INI_SECT_DEF_GRAPH_SETTINGS As String = "Default Graph Settings"
    ''' <summary>
    ''' Separator between the parts of a composite tree key. ExtractKey splits on it, and SetSIDTree
    ''' joins keys with the same ";" character, so the two must stay the same.
    ''' </summary>
    Private Const KEY_SEP As String = ";"

    ''' <summary>
    ''' INI section that stores the splitter position and the user's price-area margin, so every
    ''' chart opens with the last layout the user dragged.
    ''' </summary>
    Private Const INI_SECT_CHARTS As String = "Charts"
    Private Const INI_ITEM_SID_LINES As String = "SID Lines"
    ''' <summary>
    ''' Fallback for the "SID Lines" item. ResizeMe and InitChart use it directly as mfMouse_Y, so
    ''' on a fresh install the lower pane starts one pixel above the bottom edge and ctlChart_Resize
    ''' then clamps it up to its minimum height.
    ''' </summary>
    Private Const INI_DFLT_SID_LINES As Single = 1
    ''' <summary>
    ''' INI item for the width of the chart's price area. moChart_ScaleWidthChanged saves it and
    ''' InitChart loads it, with 70 as the default.
    ''' </summary>
    Private Const INI_ITEM_CHARTPRICEMARGIN As String = "UserPriceAreaPixelOffset"

    ''' <summary>
    ''' Key fields of the loaded symbol. Initialize copies them from the CSymbol, and Destruct
    ''' resets the strings to "". Destruct treats an empty msSymbol together with null objects as
    ''' "nothing loaded".
    ''' </summary>
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Rendering surface bound to picPCD. Its RenderComplete event is where a pending SID refresh
    ''' runs, and it also routes mouse and key input to the graphs it manages.
    ''' </summary>
    Private WithEvents moGDI As CGDIPlus
    Private moSymbol As CSymbol
    Private moAnalysis As CAnalyze
    Private moData As CRTData
    ''' <summary>
    ''' Data series for the current periodicity/compression. It is refetched from moData whenever
    ''' the PC changes or data is updated, and set to Nothing on a data clear. Most signal code
    ''' exits early while it is Nothing.
    ''' </summary>
    Private moDP As IOTDP
    ''' <summary>
    ''' Tick count reported by the signals last shown in the SID. EndPlot and ClearSignals reset it
    ''' to zero.
    ''' </summary>
    Private mlTickCount As Integer
    ''' <summary>
    ''' Handle returned by moData.AddFieldInterest in Initialize. Destruct must pass it to
    ''' RemoveFieldInterest before releasing the data reference.
    ''' </summary>
    Private mlFieldInterestHandle As Integer

    ' LEFT DATE IS THE CALCULATED LEFT DATE BASED ON THE VALUES
    ' MNDISPLAYNUMBARS & MDRIGHTDATE
    ' MDRIGHTDATE IS IDENTIFIED BY THE USER
    ' MNDISPLAYNUMBARS IS DETERMINED:
    '   - AS A RESULT OF A SCALE RESET
    '   - AS A RESULT OF AUTO-SCROLL
    '   - AS A RESULT OF THE RIGHT DATE BEING MOVED
    Private mdLeftDate As Date
    ''' <summary>
    ''' Drives every scale calculation. The SID's RightTBO is always derived from it minus the
    ''' chart's AdjustDateOffsetTotal, so any code that changes it must also recompute mdLeftDate
    ''' with CalculateLeftDate.
    ''' </summary>
    Private mdRightDate As Date
    Private mnDisplayNumBars As Integer
    ''' <summary>
    ''' Current periodicity and compression. The numeric value 0 counts as "not set": the TP
    ''' property then returns Nothing and RightDateEx skips trade-date snapping.
    ''' </summary>
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short

    ''' <summary>
    ''' Field that nothing in this class reads or writes.
    ''' </summary>
    Private mnSIDLines As Integer
    'This flag stores whether the SID should be forced to just one line
    'high.  This should always be true when PreferOneLineHigh_Setting has a
    'value of True.
    Private mbForceSIDOneLineHigh As Boolean

    ''' <summary>
    ''' Set only while a left-button drag on the control itself holds the Win32 mouse capture.
    ''' MouseMove resizes the panes only while it is set, and MouseUp clears it and persists the
    ''' splitter.
    ''' </summary>
    Private mbMouseCaptured As Boolean

    ''' <summary>
    ''' Height of the lower SID pane, measured in pixels up from the bottom of the control.
    ''' ctlChart_Resize turns it into the splitter top, so the lower pane keeps its height when the
    ''' control grows.
    ''' </summary>
    Private mfMouse_Y As Single

    ''' <summary>
    ''' Guards the one-time part of InitChart: splitter position, margin mode and crosshair options.
    ''' Those are applied only for the first symbol loaded into this control, not on later symbol
    ''' changes.
    ''' </summary>
    Private mbInitialized As Boolean

    ''' <summary>
    ''' True when the chart-speed setting is not full chart creation. In that case ctlChart_Resize
    ''' reserves room for the picSID pane; otherwise picPCD takes the whole height.
    ''' </summary>
    Private mbSIDControl As Boolean
    ''' <summary>
    ''' Marks that the SID's scale changed and it must be repainted. The repaint is deferred to
    ''' moGDI_RenderCompleted so the SID redraws after the price chart, not before it.
    ''' </summary>
    Private mbSIDDirty As Boolean

    ''' <summary>
    ''' Suppresses the re-render in SID_TreeWidthChanged while it is set.
    ''' </summary>
    Private mbPrinting As Boolean

    ''' <summary>
    ''' Last mouse position over picPCD. The double-click handler and MenuPane read it, because
    ''' neither event carries coordinates of its own.
    ''' </summary>
    Private mfMouseX As Single
    Private mfMouseY As Single

    ''' <summary>
    ''' Symbol identity given to the chart as its "pure" symbol info. It is filled by
    ''' SetPureSymbolInfo, or copied from the loaded symbol in StartPCD when mbPureSymbolSet is
    ''' False.
    ''' </summary>
    Private mtPureSymbolInfo As tSymbol
    Private mbPureSymbolSet As Boolean

    ''' <summary>
    ''' Graph-manager view of moChart. Destruct assigns the new CChart to it, so selection and graph
    ''' mode always refer to the current chart object.
    ''' </summary>
    Private moGraphMgr As IOTGraphManager


    Public Event TitleChanged(ByVal sTitle As String)
    Public Event CloseChart()
    Public Event WindowStateChange(ByVal nWindowState As System.Windows.Forms.FormWindowState)

    Private WithEvents moChart As CChart

    Private WithEvents moChartMenu As CContextMenu
    Private WithEvents moChartPopup As CContextMenu

    ''' <summary>
    ''' Teardown entry point. All data, analysis and focus-list references are released through
    ''' Destruct.
    ''' </summary>
    Private Sub UserControl_Terminate()
        Call Destruct()
    End Sub

    ''' <summary>
    ''' Name this control reports to the analysis server; it includes the symbol so each chart's
    ''' subscription can be told apart.
    ''' </summary>
    Private ReadOnly Property IOTAnalyzeNotify_Name() As String Implements AlbeTix.IOTAnalyzeNotify.Name
        Get
            IOTAnalyzeNotify_Name = "ctlChart: " & msSymbol
        End Get
    End Property

    ''' <summary>
    ''' Analysis server callback. Any message except enuResolution may change the signals shown.
    ''' Every message that reaches the Select also rebuilds the SID scale from the current right
    ''' date and bar count, forwards to the chart and renders; the SID repaints afterwards through
    ''' mbSIDDirty.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyChange(ByVal oAnalysis As IAnalyze, ByVal nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTAnalyzeNotify.NotifyChange
        ' The handler needs analysis, symbol and data series all loaded; during Initialize or
        ' after Destruct the notification is ignored.
        If moAnalysis Is Nothing Or moSymbol Is Nothing Or moDP Is Nothing Then Exit Sub

        Select Case nMessage
            Case AlbeTix.IOTAnalyzeNotify.enuAnalysisChangedType.enuResolution

                'Do Nothing

            Case AlbeTix.IOTAnalyzeNotify.enuAnalysisChangedType.enuClear

                Call Me.ClearSignals()

            ' Completion messages can arrive for any PC analysed for the symbol. Only the one this
            ' chart displays updates the SID, but the scale below is still re-synced.
            Case AlbeTix.IOTAnalyzeNotify.enuAnalysisChangedType.enuComplete

                'Only update signals for the PC on which we're interested in
                If (mnPeriodicity = nPeriodicity And mnCompression = nCompression) Then
                    UpdateSignalPlots()
                End If

        End Select
        Call CalculateLeftDate()
        ' SID scale sync: the SID's right edge is the right date's TBO less the chart's total date
        ' offset. NumDays is the displayed bar count less one plus the scale adjustment, less the
        ' pixel-to-TBO offset. For example, 100 bars with no adjustments gives 99.
        SID.RightTBO = TP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
        SID.NumDays = CInt(moChart.NumRec - 1 + moChart.AdjustDateScale - moChart.DateOffsetPixelToTBO)
        SID.ChartOptionPixelOffset = moChart.AdjustDateOffsetTotal

        mbSIDDirty = True

        ' The chart gets the same notification after the SID fields are set, so both panes render
        ' against the same scale.
        Call moChart.IOTAnalyzeNotify_NotifyChange(oAnalysis, nMessage, nPeriodicity, nCompression)
        moGDI.Render()

    End Sub

    ''' <summary>
    ''' Vote callback from the analysis server. For the displayed PC it reloads SID signals and
    ''' copies the backtest and forward-test date ranges onto the chart; for any PC it then re-syncs
    ''' the SID scale and renders.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTAnalyzeNotify.NotifyVote
        Dim sPrefix As String
        Dim oPerCom As CAnalyze

        If moAnalysis Is Nothing Or moSymbol Is Nothing Or moDP Is Nothing Then Exit Sub

        If (nPeriodicity = mnPeriodicity And nCompression = mnCompression) Then

            UpdateSignalPlots()

            ' Field prefix for this PC. The backtest start field name is built with it, while the
            ' end field "BTEnd" is read without a prefix.
            sPrefix = OTUtility2008.CPeriod.FieldPrefix(mnPeriodicity, mnCompression)

            moChart.BacktestStart = moSymbol.GetFieldDate(sPrefix & "BTStart")
            moChart.BacktestEnd = moSymbol.GetFieldDate("BTEnd")

            ' The IAnalyze argument is converted to CAnalyze to reach the forward-test range
            ' members; under Option Strict Off this is a runtime conversion.
            oPerCom = oAnalysis
            moChart.ForwardTestStart = oPerCom.ForwardTestStart(nPeriodicity, nCompression)
            moChart.ForwardTestEnd = oPerCom.ForwardTestEnd(nPeriodicity, nCompression)

            If CUtility.RunningInIDE Then
                Call CompareFLSidSig(sPrefix)
            End If

        End If

        Call CalculateLeftDate()
        SID.RightTBO = TP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
        SID.NumDays = CInt(moChart.NumRec - 1 + moChart.AdjustDateScale - moChart.DateOffsetPixelToTBO)
        SID.ChartOptionPixelOffset = moChart.AdjustDateOffsetTotal

        mbSIDDirty = True

        moChart.IOTAnalyzeNotify_NotifyVote(oAnalysis, nPeriodicity, nCompression)
        moGDI.Render()
    End Sub


    ''IOTDataNotify 
    Private ReadOnly Property IOTDataNotify_Name() As String Implements AlbeTix.IOTDataNotify.Name
        Get
            IOTDataNotify_Name = "ctlChart: " & msSymbol
        End Get
    End Property

    Private ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements AlbeTix.IOTDataNotify.IsChart
        Get
            IOTDataNotify_IsChart = True
        End Get
    End Property

    ''' <summary>
    ''' Only the final tick of a burst is passed on, so the chart redraws once per batch rather than
    ''' once per tick.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyTick(ByVal oData As AlbeTix.IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements AlbeTix.IOTDataNotify.NotifyTick
        If bLastTick = False Then Exit Sub

        If moAnalysis Is Nothing Or moData Is Nothing Or moSymbol Is Nothing Then Exit Sub

        Call moChart.IOTDataNotify_NotifyTick(oData, bTrade, bLastTick)

    End Sub

    ''' <summary>
    ''' Bar notification from the data server. A data-status change (for example to delayed) updates
    ''' the title for any PC; everything else applies only to the displayed PC.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyBars(ByVal oData As AlbeTix.IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements AlbeTix.IOTDataNotify.NotifyBars
        ' A Static local lives for the life of this control instance and starts at the enum's zero
        ' value. The first status change seen therefore raises TitleChanged.
        Static moLastDataStatus As CRTData.enuDataStatus

        If moSymbol Is Nothing Or moData Is Nothing Or moAnalysis Is Nothing Then Exit Sub

        If moData.DataStatus <> moLastDataStatus Then
            moLastDataStatus = moData.DataStatus
            RaiseEvent TitleChanged(Title())
        End If

        If nPeriodicity <> mnPeriodicity Or nCompression <> mnCompression Then Exit Sub

        ' When the shared toolbar date sits at its maximum, new bars move the global chart date
        ' forward so the view follows the newest bar.
        If goToolBars.TB.ChartDateIsAtMaximum = True Then
            Call goOTProcessCallback.UpdateChartDate()
            Call goOTProcessCallback.SetupChartControls()
        End If

        SID.Refresh()

        Call moChart.IOTDataNotify_NotifyBars(oData, nPeriodicity, nCompression, nNumBars)

    End Sub


    ''' <summary>
    ''' Data server change callback. A clear tears down the plot and drops the series. An update for
    ''' the displayed PC refetches the series and replots without reapplying the template. Every
    ''' message is then forwarded to the chart.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyChange(ByVal oData As AlbeTix.IOTRTData, ByVal nMessage As AlbeTix.enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTDataNotify.NotifyChange
        Select Case nMessage
            Case AlbeTix.enuDataChangedType.enuClear
                Call EndPlot()
                moDP = Nothing
            Case AlbeTix.enuDataChangedType.enuDataUpdated, AlbeTix.enuDataChangedType.enuRealtimeUpdated
                If nPeriodicity = mnPeriodicity And nCompression = mnCompression Then
                    ' The series object is fetched again because the update may have replaced it;
                    ' StartPlot reads moDP through StartPCD.
                    moDP = moData.DPObject(mnPeriodicity, mnCompression)
                    Call StartPlot(False, True)
                    Call goOTProcessCallback.SetupChartControls()
                End If
            Case AlbeTix.enuDataChangedType.enuPartialData
        End Select
        Call moChart.IOTDataNotify_NotifyChange(oData, nMessage, nPeriodicity, nCompression)

    End Sub


    ''' <summary>
    ''' Public read-only accessors wrap each read in the shared native-exception filter, so any
    ''' failure is logged through modOTError instead of raised to COM callers.
    ''' </summary>
    Public ReadOnly Property Chart() As CChart
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Chart = moChart
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Country = msCountry
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Exchange = msExchange
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SymbolType = mnSymbolType
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns "" when no symbol is loaded, rather than failing.
    ''' </summary>
    Public ReadOnly Property SymbolName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moSymbol Is Nothing Then
                    SymbolName = ""
                Else
                    SymbolName = moSymbol.Name
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Trade-period calculator for the current PC. It prefers the symbol's own calendar from moData
    ''' and falls back to the manager's default for the PC. It returns Nothing while mnPeriodicity
    ''' is not positive, so callers must check for Nothing or call it only once a PC is set.
    ''' </summary>
    Public ReadOnly Property TP() As INSTradePeriodPC
        Get
            Dim oTP As INSTradePeriodPC
            Dim sNativeInfo As String = String.Empty
            Try
                If mnPeriodicity > 0 Then
                    If Not moData Is Nothing Then oTP = moData.TP(mnPeriodicity, mnCompression)
                    If (oTP Is Nothing) Then oTP = goTradePeriodMgr.DefaultTP(mnPeriodicity, mnCompression)

                    TP = oTP
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property AnalysisObject() As CAnalyze
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AnalysisObject = moAnalysis
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property oSID() As ctlSID
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                oSID = SID
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting this property loads a symbol. Initialize tears down whatever was shown first, so
    ''' assigning Nothing or a symbol with an empty code leaves the control cleared.
    ''' </summary>
    Public Property SymbolObject() As CSymbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SymbolObject = moSymbol
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal oSymbol As CSymbol)

            Call Initialize(oSymbol)

        End Set
    End Property

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Periodicity = mnPeriodicity
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Compression() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Compression = mnCompression
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Bar count of the loaded series, or 0 when nothing is loaded. UpdateUI uses it to decide
    ''' whether menu items make sense.
    ''' </summary>
    Public ReadOnly Property NumBars() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moData Is Nothing Or moDP Is Nothing Then
                    NumBars = 0
                Else
                    NumBars = moDP.NumRec
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting the number of visible bars recalculates the left date and pushes the new count to
    ''' the chart and the SID. It then renders; the SID repaint follows from the dirty flag in
    ''' moGDI_RenderCompleted.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Property NumBarsDisplayed() As Integer
        Get
            NumBarsDisplayed = mnDisplayNumBars
        End Get
        Set(ByVal Value As Integer)
            mnDisplayNumBars = Value

            CalculateLeftDate()

            moChart.NumRec = mnDisplayNumBars

            ' Unlike the notification handlers, this uses the new value rather than
            ' moChart.NumRec, because the chart has only just been given the count.
            SID.NumDays = CInt(mnDisplayNumBars - 1 + moChart.AdjustDateScale - moChart.DateOffsetPixelToTBO)
            SID.RightTBO = TP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
            SID.ChartOptionPixelOffset = moChart.AdjustDateOffsetTotal

            mbSIDDirty = True

            moGDI.Render()

        End Set
    End Property

    ''' <summary>
    ''' Setting the right date goes through RightDateEx with rendering on; UpdateBarsDisplayed uses
    ''' RightDateEx directly to avoid a second render.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Property RightDate() As Date
        Get
            RightDate = mdRightDate
        End Get
        Set(ByVal Value As Date)

            Call Me.RightDateEx(Value, True)

        End Set
    End Property

    ''' <summary>
    ''' Moves the chart's right edge. For day-based PCs the date is pushed to 23:59 of its day so
    ''' the whole day's bar is inside the view. Dates the TP rejects are ignored completely, and the
    ''' left date is recalculated at the end.
    ''' </summary>
    Private Sub RightDateEx(ByVal dDate As Date, ByVal bRender As Boolean)
        Dim oTP As INSTradePeriodPC

        If mnPeriodicity <> enuPeriodicity.enuMinute And mnPeriodicity <> enuPeriodicity.enuUnknown Then
            dDate = dDate.Date.AddHours(23).AddMinutes(59)

        End If

        oTP = TP
        ' Invalid trade dates (for example a non-trading day) leave the view unchanged; nothing is
        ' rendered or stored.
        If (oTP Is Nothing = False) AndAlso (oTP.IsValidDate(dDate) = False) Then Exit Sub

        If (moSymbol Is Nothing = False) And (mnPeriodicity <> 0) And (mnCompression <> 0) Then

            ' One second is added before snapping, so a day-based date becomes 23:59:01 and
            ' MakeTradeDate places it in that day's trade period.
            mdRightDate = TP.MakeTradeDate(dDate.AddSeconds(1))
            moChart.RightDate = mdRightDate
            SID.RightTBO = TP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
            SID.ChartOptionPixelOffset = moChart.AdjustDateOffsetTotal

            If bRender = True Then
                moGDI.Render()
                SID.Refresh()
            End If
        Else
            ' Without a symbol or a PC there is no calendar to snap to, so the date is stored as
            ' given and the SID's right edge is reset to 0.
            mdRightDate = dDate
            moChart.RightDate = dDate
            SID.RightTBO = 0
        End If

        Call CalculateLeftDate()

    End Sub


    ''' <summary>
    ''' Date of the first loaded bar, or the application's current time when no bars are loaded.
    ''' </summary>
    Public ReadOnly Property FirstDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (moData Is Nothing = False) And (moDP Is Nothing = False) AndAlso (moDP.NumRec > 0) Then

                    FirstDate = moDP.Date(0)
                Else

                    FirstDate = goGlobals.OT_Now
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' TBO of FirstDate on the current PC's calendar. If TP is Nothing, the default calendar for
    ''' the PC is used instead.
    ''' </summary>
    Public ReadOnly Property FirstDateOffset() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim oTP As INSTradePeriodPC
                oTP = TP
                If (oTP Is Nothing) Then oTP = goTradePeriodMgr.DefaultTP(mnPeriodicity, mnCompression)
                FirstDateOffset = oTP.ConvertDateToTBO(FirstDate)
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property LeftDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LeftDate = mdLeftDate
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Both bar-date accessors return a fixed early date when no chart object exists, so
    ''' comparisons in PeriodicityCompression and UpdateBarsDisplayed still have a value.
    ''' </summary>
    Public ReadOnly Property FirstBarDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moChart Is Nothing Then
                    FirstBarDate = #1/2/1970#
                Else
                    FirstBarDate = moChart.FirstBarDate
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property LastBarDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moChart Is Nothing Then
                    LastBarDate = #1/2/1970#
                Else
                    LastBarDate = moChart.LastBarDate
                End If
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Set from outside before a symbol is loaded. InitChart and ResizeMe read it to choose a
    ''' one-row SID and a narrow price margin.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Property ForceSIDOneLineHigh() As Boolean
        Get
            ForceSIDOneLineHigh = mbForceSIDOneLineHigh
        End Get

        Set(ByVal Value As Boolean)
            mbForceSIDOneLineHigh = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports the SID's flag while the setter updates chart and SID together.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Property AutoAdjustMargin() As Boolean
        Get
            AutoAdjustMargin = SID.AutoAdjustMargin
        End Get

        Set(ByVal Value As Boolean)
            moChart.AutoAdjustMargin = Value

            'auto-adjust margin overrides any manually adjusted margin.
            moChart.UserPriceAreaPixelOffset = 0

            SID.AutoAdjustMargin = Value
        End Set
    End Property

    ''' <summary>
    ''' Graph mode is stored both globally and on this chart's manager. moChart_LeftClick copies the
    ''' global value back before each click, so other charts' mode changes take effect here too.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Property GraphMode() As enuPCDGraphMode
        Get
            GraphMode = moGraphMgr.GraphMode
        End Get
        Set(ByVal Value As enuPCDGraphMode)
            goGlobals.GraphMode = Value
            moGraphMgr.GraphMode = Value
        End Set
    End Property

    ''' <summary>
    ''' When graphs are deleted from the chart's right-click menu, the SID drops its plotted copies
    ''' as well.
    ''' </summary>
    Private Sub moChart_DeletedRightClickedItems() Handles moChart.DeletedRightClickedItems
        Dim sNativeInfo As String = String.Empty
        Try
            Call SID.RemoveDeletedRCGraph()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' A left click in a drawing mode starts the matching draw command and then returns the global
    ''' mode, this chart's manager and the toolbar to the pointer tool. Each drawing is therefore
    ''' one-shot, while zoom and pointer modes persist.
    ''' </summary>
    Private Sub moChart_LeftClick() Handles moChart.LeftClick
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bPointerTool As Boolean
            ' The manager is brought up to date with the shared mode before dispatch, in case
            ' another chart changed it.
            moGraphMgr.GraphMode = goGlobals.GraphMode
            bPointerTool = True
            ' Any mode not listed here keeps bPointerTool True, so it also falls back to the
            ' pointer after the click.
            Select Case goGlobals.GraphMode
                Case enuPCDGraphMode.enuTextLabelMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuLabel)
                Case enuPCDGraphMode.enuLineMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuLine)
                Case enuPCDGraphMode.enuRayMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuRay)
                Case enuPCDGraphMode.enuSegmentMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuSegment)
                Case enuPCDGraphMode.enuRectangleMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuRectangleGraph)
                Case enuPCDGraphMode.enuPolygonMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuPolygon)
                Case enuPCDGraphMode.enuTrendchannelMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuTrendChannel)
                Case enuPCDGraphMode.enuEllipseMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuEllipse)
                Case enuPCDGraphMode.enuFibonacciRetracementMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuFibonacciRetracement)
                Case enuPCDGraphMode.enuFibonacciProjectionsMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuFibonacciProjection)
                Case enuPCDGraphMode.enuFibonacciExtensionsMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuFibonacciExtension)
                Case enuPCDGraphMode.enuFibonacciFanMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuFibonacciFan)
                Case enuPCDGraphMode.enuGannFanMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuGannAngle)
                Case enuPCDGraphMode.enuAndrewsPitchforkMode
                    Call modMain.DrawCommand(Me, moChart, enuDrawCommand.enuAndrewsPitchfork)
                Case enuPCDGraphMode.enuZoomInMode
                    bPointerTool = False
                Case enuPCDGraphMode.enuPointerMode
                    bPointerTool = False
            End Select

            If bPointerTool = True Then
                goGlobals.GraphMode = enuPCDGraphMode.enuPointerMode
                moGraphMgr.GraphMode = enuPCDGraphMode.enuPointerMode
                goToolBars.TB.DrawingSwitchtoPointer()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moChart_RightClick(ByVal nMenu As AlbeTix.INSChartMenuEvents.enuChartRightClick, ByVal fX As Single, ByVal fY As Single) Handles moChart.RightClick
        Dim sNativeInfo As String = String.Empty
        Try
            Call ShowChartMenu(fX, fY)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the template's scale side and signal display flags to the SID. bRefresh accumulates
    ''' whether any flag differed, so the SID repaints only when something visible changed.
    ''' </summary>
    Friend Sub moChart_TemplateChanged() Handles moChart.TemplateChanged
        Dim sNativeInfo As String = String.Empty
        Dim bRefresh As Boolean

        Try
            If oSID.LeftScale <> moChart.Template.ScaleAtLeft Then
                oSID.LeftScale = moChart.Template.ScaleAtLeft
                bRefresh = True
            End If

            bRefresh = bRefresh Or oSID.ShowEntryDelays <> moChart.Template.ShowEntryDelays
            oSID.ShowEntryDelays = moChart.Template.ShowEntryDelays
            bRefresh = bRefresh Or oSID.ShowExitCodes <> moChart.Template.ShowExitCodes
            oSID.ShowExitCodes = moChart.Template.ShowExitCodes
            bRefresh = bRefresh Or oSID.ShowExitDelays <> moChart.Template.ShowExitDelays
            oSID.ShowExitDelays = moChart.Template.ShowExitDelays
            bRefresh = bRefresh Or oSID.ShowReinforcedSignals <> moChart.Template.ShowReinforcedSignals
            oSID.ShowReinforcedSignals = moChart.Template.ShowReinforcedSignals

            If bRefresh = True Then
                oSID.Refresh()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moChart_WindowStateChange(ByVal nWindowState As System.Windows.Forms.FormWindowState) Handles moChart.WindowStateChange
        Dim sNativeInfo As String = String.Empty
        Try
            RaiseEvent WindowStateChange(nWindowState)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moChart_CloseChart() Handles moChart.CloseChart
        Dim sNativeInfo As String = String.Empty
        Try
            RaiseEvent CloseChart()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a change of the price-area width. The width is persisted only when the SID is not
    ''' forced to one line, since that layout uses its own fixed 10-pixel margin set in InitChart.
    ''' The SID is then re-aligned with the chart.
    ''' </summary>
    Private Sub moChart_ScaleWidthChanged() Handles moChart.ScaleWidthChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If (mbForceSIDOneLineHigh) = False Then
                goGlobals.goIni.SaveData(INI_SECT_CHARTS, INI_ITEM_CHARTPRICEMARGIN, moChart.UserPriceAreaPixelOffset)
            End If

            SyncPCDandSID(moChart, SID)
            SID.Refresh()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' After a zoom or scroll on the chart, its right date becomes the control's right date and the
    ''' SID is rescaled to the chart's current record count.
    ''' </summary>
    Private Sub moChart_ScaleAdjusted() Handles moChart.ScaleAdjusted
        Dim sNativeInfo As String = String.Empty
        Try
            Call SyncSIDScale(True, moChart.NumRec)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the chart's scale into the SID. bResetRightDate pulls the right date from the chart
    ''' first; resize handlers pass False to keep the stored one. Exits after updating the left date
    ''' when no TP is available. The SID repaint is deferred through mbSIDDirty.
    ''' </summary>
    Private Sub SyncSIDScale(ByVal bResetRightDate As Boolean, ByVal nNumRec As Integer)
        Dim oTP As INSTradePeriodPC
        If bResetRightDate = True Then

            mdRightDate = moChart.RightDate

        End If
        CalculateLeftDate()

        oTP = TP

        If (oTP Is Nothing) Then Exit Sub

        SID.RightTBO = oTP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
        SID.NumDays = nNumRec - 1 + moChart.AdjustDateScale - moChart.DateOffsetPixelToTBO
        SID.ChartOptionPixelOffset = moChart.AdjustDateOffsetTotal
        SID.ChevronWidth = moChart.ChevronWidth

        mbSIDDirty = True

    End Sub

    ''' <summary>
    ''' Reset restores the globally chosen date and bar count. The right date is set first so the
    ''' left date computed by the NumBarsDisplayed setter uses the new right edge.
    ''' </summary>
    Private Sub moChart_ScaleAdjustReset() Handles moChart.ScaleAdjustReset
        Dim sNativeInfo As String = String.Empty
        Try
            RightDate = goOTProcessCallback.ChartDate

            NumBarsDisplayed = goOTProcessCallback.ChartDays
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Public so the context menu can be driven from outside; all item handling is in
    ''' ChartMenuClick.
    ''' </summary>
    Public Sub moChartMenu_Click(ByVal sParentId As String, ByVal sItemId As String) Handles moChartMenu.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Call ChartMenuClick(sParentId, sItemId)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    Private Sub moChartPopup_Click(ByVal sParentId As String, ByVal sItemId As String) Handles moChartPopup.Click
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after each chart render. A SID refresh requested by a scale change happens here, once,
    ''' after the price pane has drawn.
    ''' </summary>
    Private Sub moGDI_RenderCompleted() Handles moGDI.RenderComplete
        Dim sNativeInfo As String = String.Empty
        Try
            If mbSIDDirty = True Then
                SID.Refresh()
                mbSIDDirty = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Crosshair redraw between full renders. A temporary Graphics object is created for the
    ''' control, used and disposed. The chart reports through bRedrawCrosshairsoPCD whether the SID
    ''' should show its crosshair at lX as well.
    ''' </summary>
    Private Sub moGDI_DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean) Handles moGDI.DrawCrosshairs
        Dim sNativeInfo As String = String.Empty
        Dim bRedrawCrosshairsoPCD As Boolean
        Try
            moGDI.GraphicsObject = Me.CreateGraphics
            Call moChart.UpdateCrossHairs(bRefresh, bRedrawCrosshairsoPCD)
            Call SID.UpdateCrossHairs(bVisible And bRedrawCrosshairsoPCD, lX)
            moGDI.GraphicsObject.Dispose()
            moGDI.GraphicsObject = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' DoubleClick carries no coordinates, so the last position stored by the mouse handlers is
    ''' used.
    ''' </summary>
    Private Sub picPCD_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picPCD.DoubleClick
        Dim sNativeInfo As String = String.Empty
        Try
            Call CType(moGDI, IOTGraphManager).DoubleClick(mfMouseX, mfMouseY)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' All three picPCD mouse handlers record the position first and then convert the button and
    ''' modifier state to the graph manager's enums before forwarding.
    ''' </summary>
    Private Sub picPCD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPCD.MouseDown
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks
            nMods = CUtility.GetModifierKeys
            nButton = CUtility.GetMouseButton(e.Button)
            mfMouseX = e.X
            mfMouseY = e.Y
            CType(moGDI, IOTGraphManager).MouseDown(nButton, nMods, e.X, e.Y)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub picPCD_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPCD.MouseMove
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks
            nMods = CUtility.GetModifierKeys
            nButton = CUtility.GetMouseButton(e.Button)
            mfMouseX = e.X
            mfMouseY = e.Y
            CType(moGDI, IOTGraphManager).MouseMove(nButton, nMods, e.X, e.Y)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub picPCD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPCD.MouseUp
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks
            nMods = CUtility.GetModifierKeys
            nButton = CUtility.GetMouseButton(e.Button)
            mfMouseX = e.X
            mfMouseY = e.Y
            CType(moGDI, IOTGraphManager).MouseUp(nButton, nMods, e.X, e.Y)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The paint event's Graphics is handed to the GDI wrapper only for the duration of the render
    ''' and cleared afterwards, because it is invalid once Paint returns.
    ''' </summary>
    Private Sub picPCD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picPCD.Paint
        Dim sNativeInfo As String = String.Empty
        Try
            If moGDI Is Nothing Then Exit Sub
            moGDI.GraphicsObject = e.Graphics
            moGDI.Render()
            moGDI.GraphicsObject = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resizes the drawing surface and the chart to the picture box. The SID rescale is needed only
    ''' when the chart has a pixel-to-TBO offset, since that offset depends on the width.
    ''' </summary>
    Private Sub picPCD_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picPCD.Resize
        Dim sNativeInfo As String = String.Empty
        Try
            If moGDI Is Nothing Then Exit Sub
            If moChart Is Nothing Then Exit Sub
            If goGlobals Is Nothing Then Exit Sub

            moGDI.Resize()
            moChart.Move(0, 0, picPCD.Width, picPCD.Height)

            If moSymbol Is Nothing = False Then
                If moChart.DateOffsetPixelToTBO <> 0 Then Call SyncSIDScale(False, moChart.NumRec)

                moGDI.Render()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the SID control exactly over the picSID placeholder on both resize and move, then
    ''' rescales it for the same offset reason as picPCD_Resize.
    ''' </summary>
    Private Sub picSID_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSID.Resize, picSID.Move
        Dim sNativeInfo As String = String.Empty
        Try
            If (moChart Is Nothing = False) And (moSymbol Is Nothing = False) Then

                SID.Location = picSID.Location
                SID.Size = picSID.Size

                SID.SetSIDSize(0, 0, picSID.Width, picSID.Height)
                If moChart.DateOffsetPixelToTBO <> 0 Then Call SyncSIDScale(False, moChart.NumRec)

            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Key routing is a chain. This control handles Delete and Return on a selected graph first,
    ''' then the graph manager; a key neither consumes goes to the focus-list form. AndAlso stops
    ''' the chain at the first handler that returns True.
    ''' </summary>
    Private Sub ctlChart_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nMods As enuKeyMasks
            nMods = CUtility.GetModifierKeys()
            If CheckKeyDown(e.KeyCode, nMods) = False AndAlso CType(moGDI, IOTGraphManager).KeyDown(CType(e.KeyCode, Short), nMods) = False Then
                goOTProcessCallback.frmFocusListCheckKeyDown(e.KeyCode, nMods)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' A left press on the control's own surface, outside both picture boxes, starts a splitter
    ''' drag. SetCapture keeps mouse events coming here even when the pointer leaves the control.
    ''' </summary>
    Private Sub ctlChart_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim sNativeInfo As String = String.Empty
        Try
            Dim lRet As Integer
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks

            nMods = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)
            If nButton = enuMouseButtons.enuLeft Then

                lRet = SetCapture(Me.Handle.ToInt32)
                mbMouseCaptured = True

            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' While dragging, the pointer's distance from the bottom becomes the new SID height. For
    ''' example, Height 400 with e.Y 300 gives 100. The layout is then recomputed at once.
    ''' </summary>
    Private Sub ctlChart_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks

            nMods = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)
            If mbMouseCaptured = True Then
                mfMouse_Y = Me.Height - e.Y

                Call ctlChart_Resize(Me, New System.EventArgs)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' Ending the drag releases the capture and saves the splitter height, so ResizeMe and
    ''' InitChart restore it for new charts.
    ''' </summary>
    Private Sub ctlChart_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim sNativeInfo As String = String.Empty
        Try
            Dim lRet As Integer
            Dim nButton As enuMouseButtons
            Dim nMods As enuKeyMasks

            nMods = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)
            If mbMouseCaptured = True Then

                lRet = ReleaseCapture()
                mbMouseCaptured = False

                goGlobals.goIni.SaveData(INI_SECT_CHARTS, INI_ITEM_SID_LINES, mfMouse_Y)

            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' Lays out the two panes from mfMouse_Y. With SPLITTER_HEIGHT 2 and Height 400: mfMouse_Y 100
    ''' puts the SID at top 300, 100 high, and the chart at 298 high. mfMouse_Y 1 puts the SID top
    ''' at 399, which is clamped to 396, leaving a 4-pixel SID and a 394-pixel chart. Without a SID
    ''' pane the chart fills the height.
    ''' </summary>
    Private Sub ctlChart_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim sNativeInfo As String = String.Empty
        Try
            Dim lHeight As Single
            Dim lSIDTop As Single
            If mbSIDControl = True Then
                lSIDTop = Me.Height - mfMouse_Y
                ' The SID top is clamped to between three splitter heights from the top and two
                ' from the bottom, so neither pane can be dragged away entirely.
                lSIDTop = modUtility.TIIf(lSIDTop > Me.Height - (2 * SPLITTER_HEIGHT), Me.Height - (2 * SPLITTER_HEIGHT), lSIDTop)
                lSIDTop = modUtility.TIIf(lSIDTop < (3 * SPLITTER_HEIGHT), (3 * SPLITTER_HEIGHT), lSIDTop)
                lHeight = Me.Height - lSIDTop
                lHeight = modUtility.TIIf(lHeight < 0, 0, lHeight)
                picSID.Location = New System.Drawing.Point(0, lSIDTop)

                picSID.Size = New System.Drawing.Size(Me.Width, lHeight)
                If Not (moChart Is Nothing) And Not (moSymbol Is Nothing) Then
                    If moChart.DateOffsetPixelToTBO <> 0 Then Call SyncSIDScale(False, moChart.NumRec)
                End If
                ' The chart ends one splitter height above the SID, and is then held between two
                ' splitter heights and the control height less three.
                lHeight = lSIDTop - SPLITTER_HEIGHT
                If lHeight > (Me.Height - (3 * SPLITTER_HEIGHT)) Then lHeight = (Me.Height - (3 * SPLITTER_HEIGHT))
                lHeight = modUtility.TIIf(lHeight < (2 * SPLITTER_HEIGHT), (2 * SPLITTER_HEIGHT), lHeight)

            Else

                lHeight = Me.Height

            End If
            picPCD.Location = New System.Drawing.Point(0, 0)
            picPCD.Size = New System.Drawing.Size(Me.Width, lHeight)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking a SID vote row passes the click to the voting engine for the best strategy at
    ''' record nRec. Left button maps to 1 and Shift to 1; any other button or modifier maps to 0.
    ''' Ignored in Popex mode or when data, analysis or series are missing.
    ''' </summary>
    Private Sub SID_ClickVote(ByRef nRec As Integer, ByRef nButton As System.Windows.Forms.MouseButtons, ByRef nShift As System.Windows.Forms.Keys) Handles SID.ClickVote
        Dim sNativeInfo As String = String.Empty
        Try
            If (moData Is Nothing = True) Or (moAnalysis Is Nothing = True) Or (moDP Is Nothing = True) Then Exit Sub

            If goGlobals.Mode = enuMode.enuPopex Then Exit Sub

            Dim oSignals As INSVotingSignals
            Dim oVoteBlock As INSStrategyBlock
            Dim oSym As INSSymbol

            'IF SIGNALS NOT AVAILABLE FOR THIS SYMBOL THEN EFFECTIVELY DO NOTHING
            oSym = moSymbol
            ' The symbol object is re-initialised with this chart's key fields before it is passed
            ' to the voting engine.
            oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            oSignals = moAnalysis.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)
            '   *** NOTE:  Only the best strategy can add systems and filters
            oVoteBlock = goVote
            oVoteBlock.ClickVote(modUtility.TIIf(nButton = MouseButtons.Left, 1, 0), modUtility.TIIf(nShift = Keys.Shift, 1, 0), goVote.BestStrategy, "", moDP, oSignals, oSym, mnPeriodicity, mnCompression, nRec, "")
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Filter row click. The strategy is the best strategy, or the first segment of the row's
    ''' parent key; the vote block is the last segment. For example, parent key "S1;B2" with no best
    ''' strategy gives strategy "S1" and block "B2". Right click plots the filter using the event's
    ''' PC; other buttons go to ClickFilter with the chart's PC.
    ''' </summary>
    Private Sub SID_ClickFilter(ByVal sUniqueID As String, ByVal sName As String, ByVal sCaption As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer) Handles SID.ClickFilter
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sStrategy As String
            Dim sVote As String

            'VERIFY THAT THE CLICK DOESN'T INVOLVE A BLOCK HEADER
            sStrategy = goVote.BestStrategy
            If sStrategy = "" Then sStrategy = ExtractKey(sParentKey, 0)
            sVote = ExtractKey(sParentKey, -1)

            If nButton = System.Windows.Forms.MouseButtons.Right Then
                Call moChart.PlotFilter(sStrategy, sVote, sName, sUniqueID, sCaption, nPeriodicity, nCompression)
            Else
                Call ClickFilter(sStrategy, sVote, sName, sUniqueID, nButton, nShift, mnPeriodicity, mnCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' System row click; keys are resolved as for filters, with the last segment of the parent key
    ''' naming the block. Right click plots the system on the chart; other buttons go to
    ''' ClickSystem.
    ''' </summary>
    Private Sub SID_ClickSystem(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer) Handles SID.ClickSystem
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sStrategy As String
            Dim sBlock As String

            'VERIFY THAT THE CLICK DOESN'T INVOLVE A BLOCK HEADER
            sStrategy = goVote.BestStrategy
            If sStrategy = "" Then sStrategy = ExtractKey(sParentKey, 0)
            sBlock = ExtractKey(sParentKey, -1)

            If nButton = System.Windows.Forms.MouseButtons.Right Then
                Call moChart.PlotSystem(sStrategy, sBlock, sName, sUniqueID, nPeriodicity, nCompression)
            Else
                Call ClickSystem(sStrategy, sBlock, sName, sUniqueID, nButton, nShift, mnPeriodicity, mnCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Strategy row click; the row's name is used as the strategy key for both the signals lookup
    ''' and the vote. Clicks on negative records, outside the data, are ignored.
    ''' </summary>
    Private Sub SID_ClickStrategy(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer) Handles SID.ClickStrategy
        Dim sNativeInfo As String = String.Empty
        Try
            If (moData Is Nothing = True) Or (moDP Is Nothing = True) Then Exit Sub

            If nRec < 0 Then Exit Sub

            Dim oSignals As INSVotingSignals
            Dim oSym As INSSymbol

            'IF SIGNALS NOT AVAILABLE FOR THIS SYMBOL THEN EFFECTIVELY DO NOTHING
            oSym = moSymbol
            oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            oSignals = moAnalysis.SignalsPC(sName, mnPeriodicity, mnCompression)

            CType(goVote, INSStrategyBlock).ClickVote(modUtility.TIIf(nButton = MouseButtons.Left, 1, 0), modUtility.TIIf(nShift = Keys.Shift, 1, 0), sName, "", moDP, oSignals, oSym, mnPeriodicity, mnCompression, nRec, "")
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Strategy block row click. The strategy is resolved as for filters and systems, and the row
    ''' name is passed as the block to vote on.
    ''' </summary>
    Private Sub SID_ClickStrategyBlock(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer) Handles SID.ClickStrategyBlock
        Dim sNativeInfo As String = String.Empty
        Try
            If (moData Is Nothing = True) Or (moDP Is Nothing = True) Then Exit Sub

            If nRec < 0 Then Exit Sub

            Dim sStrategy As String
            Dim oSignals As INSVotingSignals
            Dim oStrategy As INSStrategyBlock
            Dim oSym As INSSymbol

            sStrategy = goVote.BestStrategy
            If sStrategy = "" Then sStrategy = ExtractKey(sParentKey, 0)

            'IF SIGNALS NOT AVAILABLE FOR THIS SYMBOL THEN EFFECTIVELY DO NOTHING
            oSym = moSymbol
            oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            oSignals = moAnalysis.SignalsPC(sStrategy, mnPeriodicity, mnCompression)
            oStrategy = goVote
            oStrategy.ClickVote(modUtility.TIIf(nButton = MouseButtons.Left, 1, 0), modUtility.TIIf(nShift = Keys.Shift, 1, 0), sStrategy, sName, moDP, oSignals, oSym, mnPeriodicity, mnCompression, nRec, "")
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The SID's tree width changed, so the chart's price area is re-synced to match. A render
    ''' follows only if that marked the chart dirty.
    ''' </summary>
    Private Sub SID_TreeWidthChanged(ByVal lNewWidth As Integer) Handles SID.TreeWidthChanged
        Dim sNativeInfo As String = String.Empty
        Try
            SyncPCDandSID(moChart, SID)
            If moChart.Dirty = True And mbPrinting = False Then moGDI.Render()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub SID_TreeVisible(ByVal bVisible As Boolean) Handles SID.TreeVisible
        Dim sNativeInfo As String = String.Empty
        Try
            SyncPCDandSID(moChart, SID)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a symbol into the control. The order is: tear down, prepare the template, verify the
    ''' symbol is in the database, acquire data and analysis references, plot, then decide whether
    ''' analysis is needed. nLabel records the last step reached and is written to the log if
    ''' anything throws; the exception is then rethrown.
    ''' </summary>
    Private Sub Initialize(ByVal oSymbol As CSymbol)
        Dim bBusy As Boolean
        Dim nSignalRegister As enuSymbolCommand
        Dim nLabel As Integer
        Dim oTemplate As CChartTemplate
        Dim sPath As String

        Try

            nLabel = 0
            ' Destruct runs before the null checks, so passing Nothing or an empty symbol always
            ' leaves a blank chart with a fresh GDI surface.
            Call Destruct()
            moGDI = New CGDIPlus
            moGDI.Initialize(CType(picPCD, Control))
            nLabel = 1

            If oSymbol Is Nothing Then Exit Sub


            If Len(oSymbol.Symbol) = 0 Then Exit Sub

            ' The SID pane's presence follows the global chart speed. The layout is recomputed
            ' only when that choice differs from the last one used.
            If mbSIDControl <> (goGlobals.ChartSpeed <> enuChartSpeed.enuFullChartCreation) Then
                mbSIDControl = goGlobals.ChartSpeed <> enuChartSpeed.enuFullChartCreation
                Call ctlChart_Resize(Me, New System.EventArgs)
            End If

            msSymbol = oSymbol.Symbol
            msCountry = oSymbol.Country
            msExchange = oSymbol.Exchange
            mnSymbolType = oSymbol.SymType

            moChart.ChartHandle = Me.Handle.ToInt32
            oTemplate = CChartTemplateMgr.GetChartTemplate()

            ' A chart that already has a template keeps it, unless a global template name is set
            ' and the current template's name differs from it (compared case-insensitively).
            If moChart.Template Is Nothing Then
                moChart.Template = oTemplate
            Else
                If Len(goGlobals.ChartTemplate) > 0 And StrComp(oTemplate.Name, moChart.Template.Name, CompareMethod.Text) <> 0 Then

                    moChart.Template = oTemplate
                End If
            End If

            Call moChart.ApplyTemplate(False, False, CChartTemplate.enuTemplateUpdate.enuChartSettings)

            sPath = oSymbol.PathIndex & "/" & oSymbol.PathName
            nLabel = 2
            ' Raised before any data reference is taken, so a symbol not in the database leaves
            ' nothing to free except the GDI surface already created.
            If oSymbol.InDatabase = False Then Throw New System.ArgumentException("'" & msSymbol & "' is not in the database.", "Chart:Symbol")

            nLabel = 3
            ' In EOD profile the global process is marked not done while the chart loads. The
            ' catch block and the end of this method both set it back.
            bBusy = goProfile.ProfileMode = enuProfileMode.enuEOD
            If bBusy Then goProcess.ProcessIsDone = False
            moSymbol = oSymbol
            nLabel = 4 ' Update the Title bar
            RaiseEvent TitleChanged(Title())

            nLabel = 5
            ' The layout and an empty render happen before data loading, so the user sees the
            ' chart frame while data is fetched.
            Call InitChart()
            Call picSID_Resize(picSID, EventArgs.Empty)
            moGDI.Render()
            SID.RefreshSID()

            nLabel = 6

            moData = goDataServer.GetReference(msSymbol, msCountry, msExchange, mnSymbolType, Me)

            ' Interest is registered for all fields; Destruct removes it with the returned handle.
            mlFieldInterestHandle = moData.AddFieldInterest(Integer.MaxValue)

            nLabel = 7
            ' EOD profile loads from the symbol's database path; other profiles pass an empty path
            ' and index 0.
            If goProfile.ProfileMode = enuProfileMode.enuEOD Then
                Call moData.LoadData(moSymbol.PathName, moSymbol.PathIndex)

            Else
                Call moData.LoadData("", 0)
            End If
            nLabel = 71

            moDP = moData.DPObject(mnPeriodicity, mnCompression)

            nLabel = 8

            moAnalysis = goAnalyzeServer.GetReference(msSymbol, msCountry, msExchange, mnSymbolType, Me)

            nLabel = 9
            Call StartPlot(False, False)

            nLabel = 12
            ' Applies the full template update after the plots exist, so template plots attach to
            ' the loaded data.
            moChart.ApplyTemplate(False, False, CType(&HFFF3, CChartTemplate.enuTemplateUpdate))

            nLabel = 15

            moGDI.Render()
            SID.RefreshSID()

            If bBusy Then goProcess.ProcessIsDone = True
            If goProfile.IsRTProfile Then
                ' RT CANNOT VOTE; RT DOES NOT ALLOW SIGNALS TO BE RECALCULABLE LOCALLY. THEREFORE THE
                ' SYSTEM MUST CHECK THE LAST VOTE DATE AND UNDERTAKE A RECALCULATION (I.E ANALYSIS) IF NECESSARY. THE
                ' ANALYZE IS REQUIRED TO CHECK TO SEE WHETHER BACKTESTING IS COMPLETE AND VOTING HAS OCCURRED
                ' SIGNALS ARE ALWAYS VOTED THROUGOUT A SESSION.
                Call moAnalysis.CheckAnalyzeStatus(-1, -1)

            Else
                'EOD PROFILE IS ALWAYS DONE FROM 100% SCRATCH AND FOLLOWS A BATCH PROCESS.

                ' *** NOTE ANALYZE HERE BECAUSE WE SHOULD NOT HAVE TO ANALYZE WHEN THE CHART IN QUESTION IS CLOSED
                If IsAnalyzeRequired() Then

                    ' Flags start as a plain analyse request. A request is sent only if a forced
                    ' focus-list update or resource allocation was added, because nSignalRegister
                    ' then differs from enuAnalyze.
                    nSignalRegister = enuSymbolCommand.enuAnalyze

                    If moSymbol.InFocusList Then
                        If ((goChartBook Is Nothing = False) AndAlso (goProfile Is Nothing = False)) Then
                            If ((goChartBook.IsGroupPageSelected = False) Or (goProfile.FastGroupCharts = False)) AndAlso goGlobals.ChartSpeed <> enuChartSpeed.enuFullChartCreation Then
                                nSignalRegister = nSignalRegister Or enuSymbolCommand.enuForceFLUpdate
                            End If
                        End If
                    End If
                    ' On-demand sessions request resources outside simulation and game modes.
                    If goGlobals.OnDemand And (Not (goGlobals.Mode = enuMode.enuSimulationMode) And Not (goGlobals.Mode = enuMode.enuGameMode)) Then nSignalRegister = nSignalRegister Or enuSymbolCommand.enuAllocateResources

                    If nSignalRegister <> enuSymbolCommand.enuAnalyze Then
                        Call goOTProcessCallback.CmdRequestAddSymbolToAnalyze("", "", msSymbol, msCountry, msExchange, mnSymbolType, nSignalRegister, enuSymbolTestPriority.enuNormalPriority, enuProcessRequire.enuDataAndSignals, enuNeuralNetworkPass.enuNoPass)
                    End If
                Else
                    'LOAD SIGNALS IF AVAILABLE OTHERWISE CLEAR
                    IOTAnalyzeNotify_NotifyVote(moAnalysis, mnPeriodicity, mnCompression)
                End If
            End If
            ' Pure symbol info set by SetPureSymbolInfo applies to one load only; the next load
            ' copies the symbol's own info unless SetPureSymbolInfo is called again first.
            mbPureSymbolSet = False

        Catch ex As Exception
            ' The log line holds the symbol key, database path, PC and the last nLabel reached,
            ' which identifies the failing step.
            Call modOTError.Log("Chart_SymbolObjectSet: " & msSymbol & "," & msCountry & "," & msExchange & "," & Format(mnSymbolType) & ": Path=" & sPath & ", PC=" & Format(mnPeriodicity) & "/" & Format(mnCompression) & ", Label=" & Format(nLabel))

            If bBusy Then goProcess.ProcessIsDone = True
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Stores the identity the chart should show as its pure symbol. It takes effect only if called
    ''' before the next symbol assignment, since Initialize clears mbPureSymbolSet after StartPCD
    ''' has used it.
    ''' </summary>
    Public Sub SetPureSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sSector As String, ByVal sGroup As String, ByVal sSubGroup As String)
        Dim sNativeInfo As String = String.Empty
        Try
            With mtPureSymbolInfo

                .sSymbol = sSymbol
                .sCountry = sCountry
                .sExchange = sExchange
                .nSymbolType = nSymbolType
                .sName = sName
                .sSector = sSector
                .sGroup = sGroup
                .sSubGroup = sSubGroup

            End With

            mbPureSymbolSet = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ''' <summary>
    ''' The base refresh only repaints the control, so the GDI render is called as well to redraw
    ''' the chart.
    ''' </summary>
    Public Overrides Sub Refresh()
        Dim sNativeInfo As String = String.Empty
        Try
            MyBase.Refresh()
            Call moGDI.Render()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the splitter height: one SID item when forced to one line, otherwise the saved INI
    ''' value. It then re-lays out both panes.
    ''' </summary>
    Public Sub ResizeMe()
        Dim sNativeInfo As String = String.Empty
        Try
            If (mbForceSIDOneLineHigh = True) Then
                mfMouse_Y = Me.SID.itemHeight
            Else
                mfMouse_Y = goGlobals.goIni.LoadData(INI_SECT_CHARTS, INI_ITEM_SID_LINES, INI_DFLT_SID_LINES)

            End If

            Call ctlChart_Resize(Me, New System.EventArgs)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub SetFocus()
        Dim sNativeInfo As String = String.Empty
        Try
            Call Me.Focus()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the displayed periodicity/compression and keeps the view near the same point in
    ''' time. Only daily, weekly and minute with a non-zero compression are accepted. The chart's
    ''' manual zoom and offset survive the reload.
    ''' </summary>
    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            If nPeriodicity = mnPeriodicity And nCompression = mnCompression Then Exit Sub

            If (nPeriodicity <> enuPeriodicity.enuDaily And nPeriodicity <> enuPeriodicity.enuWeekly And nPeriodicity <> enuPeriodicity.enuMinute) _
            Or (nCompression = 0) Then

                Throw New System.ArgumentException("ctlChart.PeriodicityCompression", "Invalid PC: " & nPeriodicity & "/" & nCompression)
            End If

            ' Before a symbol is loaded only the PC is stored; Initialize fetches the series for
            ' it later.
            If (moData Is Nothing = True) Or (moSymbol Is Nothing = True) Then
                moDP = Nothing
                mnPeriodicity = nPeriodicity
                mnCompression = nCompression
                Exit Sub
            End If

            moDP = moData.DPObject(nPeriodicity, nCompression)

            ' A missing series for the new PC triggers an intraday data request, after which the
            ' series is looked up again.
            If (moDP Is Nothing = True) Then
                moData.RequestIntradayDataPCSpecific(nPeriodicity, nCompression)
                moDP = moData.DPObject(nPeriodicity, nCompression)
            End If

            ' Switching into minute bars with a right date in the future moves the view back to
            ' the current time.
            If (nPeriodicity = enuPeriodicity.enuMinute And mnPeriodicity <> enuPeriodicity.enuMinute) Then
                If mdRightDate > Now Then
                    RightDate = goGlobals.OT_Now
                End If
            End If

            Dim sDate As Date
            Dim dLastDate As Date
            Dim dOffset As Single
            Dim dScale As Single
            Dim dAdjustPriceOffset As Single
            Dim dAdjustPriceScale As Single
            Dim oTP As INSTradePeriodPC

            oTP = moData.TP(nPeriodicity, nCompression)
            sDate = mdRightDate
            ' When the view is auto-scaled or not shifted past the last bar, the new right date is
            ' derived from the old one. When moving to a smaller periodicity enum value, or a
            ' smaller compression on the same periodicity, the date is first moved to one second
            ' before the old PC's next trade date. It is then snapped to the new PC's calendar.
            If moChart.AutoScale Or moChart.AdjustDateOffset <= 0 Then
                If mnPeriodicity <> enuPeriodicity.enuUnknown Then
                    If nPeriodicity < mnPeriodicity Or (nPeriodicity = mnPeriodicity And nCompression < mnCompression) Then
                        sDate = moData.TP(mnPeriodicity, mnCompression).NextTradeDate(sDate).AddSeconds(-1)
                    End If
                End If

                sDate = oTP.MakeTradeDate(sDate)
            End If

            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

            ' ReLoad resets the chart's adjusted scales through StartPCD, so the user's zoom and
            ' offsets are saved here and restored after it.
            dOffset = moChart.AdjustDateOffset

            dScale = moChart.AdjustDateScale
            dAdjustPriceOffset = moChart.AdjustPriceOffset
            dAdjustPriceScale = moChart.AdjustPriceScale

            Call Me.ReLoad()

            moChart.AdjustDateOffset = dOffset
            moChart.AdjustDateScale = dScale
            moChart.AdjustPriceOffset = dAdjustPriceOffset
            moChart.AdjustPriceScale = dAdjustPriceScale

            ' The handlers are called directly to re-save the margin and re-sync the SID against
            ' the reloaded chart.
            moChart_ScaleWidthChanged()
            moChart_ScaleAdjusted()

            ' A date outside the loaded bars (at or before the first, or after the last) falls
            ' back to the current trade period. If the recomputed left date is then past the last
            ' bar, nothing would be visible, so the view jumps to the current period again.
            If sDate <> mdRightDate Then
                dLastDate = LastBarDate
                If sDate <= FirstBarDate Or sDate > dLastDate Then
                    sDate = oTP.MakeTradeDate(goGlobals.OT_Now)
                End If
                RightDate = sDate 'Force an update of the PCD elements

                If mdLeftDate >= dLastDate Then

                    RightDate = oTP.MakeTradeDate(goGlobals.OT_Now)

                End If

            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fits the view to a date range. If both dates lie before the first bar or both after the
    ''' last, or either is not a trade date, the whole series is shown. Otherwise the bars are
    ''' counted from the trade date before dDateLeft up to dDateRight, and negative counts become 0.
    ''' </summary>
    Public Sub UpdateBarsDisplayed(ByVal dDateLeft As Date, ByVal dDateRight As Date)
        Dim sNativeInfo As String = String.Empty
        Try
            If moData Is Nothing = True Or moSymbol Is Nothing = True Or moDP Is Nothing = True Or dDateLeft > dDateRight Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            Dim dDateLeftPrev As Date
            Dim nNumBars As Integer
            Dim oTP As INSTradePeriodPC

            oTP = TP

            If (dDateLeft < FirstBarDate And dDateRight < FirstBarDate) Or (dDateLeft > LastBarDate And dDateRight > LastBarDate) Or Not (oTP.IsValidDate(dDateLeft) And oTP.IsValidDate(dDateRight)) Then
                ' EITHER LEFT OR RIGHT LIES BEYOND THE FIRST OR LAST BAR DATE THEREFORE SET NUM BARS TO MAX POSSIBLE
                dDateLeft = FirstBarDate
                dDateRight = LastBarDate
                nNumBars = moDP.NumRec
            Else
                dDateLeftPrev = oTP.PrevTradeDate(dDateLeft)
                nNumBars = oTP.NumTradeBarsBetween(dDateLeftPrev, dDateRight)

                If nNumBars < 0 Then
                    nNumBars = 0
                End If
            End If


            ' The right date is set without rendering; the NumBarsDisplayed setter then renders
            ' once with both values in place.
            RightDateEx(dDateRight, False)
            NumBarsDisplayed = nNumBars
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window title: "Game Symbol" in game mode, otherwise symbol and name with the PC
    ''' description, plus " - DELAYED" for delayed data. The chart's own PC is shown when the chart
    ''' already has symbol info.
    ''' </summary>
    Private Function Title() As String
        Dim oPerCom As CPeriod
        Dim sTitle As String

        oPerCom = New CPeriod
        If (moSymbol Is Nothing = True) Then
            Title = ""
        Else
            If goGlobals.Mode = enuMode.enuGameMode Then
                sTitle = "Game Symbol"
            Else
                sTitle = msSymbol & " - " & moSymbol.Name

                oPerCom.Periodicity = mnPeriodicity
                oPerCom.Compression = mnCompression

                If moChart Is Nothing = False Then
                    If Len(moChart.SymbolInfo.sSymbol) > 0 Then
                        oPerCom.Periodicity = moChart.Periodicity
                        oPerCom.Compression = moChart.Compression
                    End If
                End If

                sTitle = sTitle & " (" & oPerCom.Description & ")"
                If Not (moData Is Nothing = True) Then
                    If moData.DataStatus = CRTData.enuDataStatus.enuDelayed Then
                        sTitle = sTitle & " - DELAYED"
                    End If
                End If
            End If

            Title = sTitle
        End If

    End Function

    ''' <summary>
    ''' Prepares the chart's margin on every load, and the splitter, margin mode and crosshair
    ''' options on the first load only. In one-line mode the SID is one item high and the margin
    ''' adjusts automatically; otherwise INI values are used.
    ''' </summary>
    Private Sub InitChart()
        If mbForceSIDOneLineHigh Then
            'leave some room to view last bar's price in the 'free' margin area.
            moChart.UserPriceAreaPixelOffset = 10
        Else
            moChart.UserPriceAreaPixelOffset = goGlobals.goIni.LoadData(INI_SECT_CHARTS, INI_ITEM_CHARTPRICEMARGIN, 70)
        End If


        If mbInitialized = False Then

            mbInitialized = True

            If mbForceSIDOneLineHigh Then
                mfMouse_Y = Me.SID.itemHeight
                'auto-adjust margin stretches the SID to the left has left scale - base width to match
                'PCD price scale width.
                SID.AutoAdjustMargin = True
                moChart.AutoAdjustMargin = True
            Else
                mfMouse_Y = goGlobals.goIni.LoadData(INI_SECT_CHARTS, INI_ITEM_SID_LINES, INI_DFLT_SID_LINES)

                SID.AutoAdjustMargin = goGlobals.goIni.LoadData("Options", "AutoAdjustMargin", True)
                moChart.AutoAdjustMargin = SID.AutoAdjustMargin
            End If
            moChart.OptionDataValuesWinPos = CChart.enuDataValuesWinPos.enuTopRightWin
            moChart.Enable3StatesCrosshairs = goGlobals.goIni.LoadData("Options", "Enable3StatesCrosshairs", False)
            Call ctlChart_Resize(Me, New System.EventArgs)

            Call ApplyChartOptions()

        End If

    End Sub

    ''' <summary>
    ''' Pushes chart template settings to the chart, then copies the signal flags, scale side and
    ''' font to the SID with SID redraw off so it paints once. The SID font is rebuilt from the
    ''' template font's name and size only.
    ''' </summary>
    Public Sub ApplyChartOptions()
        Dim sNativeInfo As String = String.Empty
        Try
            If moChart Is Nothing Then Exit Sub
            If moChart.Template Is Nothing Then Exit Sub

            Call moChart.ApplyTemplate(False, False, CChartTemplate.enuTemplateUpdate.enuChartSettings)

            SID.SetRedraw(False)

            With moChart.Template

                SID.ShowEntryDelays = .ShowEntryDelays
                SID.ShowExitDelays = .ShowExitDelays
                SID.ShowExitCodes = .ShowExitCodes
                SID.ShowReinforcedSignals = .ShowReinforcedSignals
                SID.LeftScale = .ScaleAtLeft
                SID.Font = New System.Drawing.Font(.Font.Name, .Font.Size)

            End With

            moGDI.Render()

            SID.SetRedraw(True)
            SID.Refresh()

            SyncPCDandSID(moChart, SID)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ''' <summary>
    ''' Aligns the SID with the chart. The wider of the chart's minimum price area and the SID tree
    ''' width is applied to both, so the SID's columns line up with the chart's bars. Margins are
    ''' then set for the side the price scale is on.
    ''' </summary>
    Public Shared Sub SyncPCDandSID(ByVal oChart As CChart, ByVal oSID As ctlSID)
        Dim sNativeInfo As String = String.Empty
        Try
            If oSID.LeftScale <> oChart.ScaleAtLeft Then
                oSID.LeftScale = oChart.ScaleAtLeft
            End If

            Dim nMax As Integer
            ' Example: a minimum price area of 45 and a tree width of 30 give 45 for both; when
            ' both are 0 neither is changed.
            nMax = modUtility.TIIf(oChart.MinPriceAreaPixelOffset > oSID.TreeWidth, oChart.MinPriceAreaPixelOffset, oSID.TreeWidth)
            If nMax > 0 Then
                oSID.TreeWidth = nMax
                Call oChart.SetPriceAreaPixelOffset(nMax)
            End If

            ' With the scale on the left, the SID's right margin must also cover the Fibonacci and
            ' chevron area. Whether that area is wider than the system metric decides which of the
            ' two margins takes up the difference.
            If oChart.ScaleAtLeft = True Then

                'define arbitray left margin

                oChart.LeftMargin = 2 * oChart.OnePixelSizeX
                oSID.LeftMargin = oChart.LeftMargin * oChart.OnePixelSizeX
                If oChart.FibonacciWidth + oChart.ChevronWidth > modDLL.GetSystemMetrics(2) Then

                    'if inclusive of margin and the displayed oChart region fibonacci plot exceeds the border then
                    'calculate a new right margin for the SID.
                    oChart.RightMargin = 2 * oChart.OnePixelSizeX
                    oSID.RightMargin = oChart.RightMargin + oChart.FibonacciWidth + oChart.ChevronWidth - modDLL.GetSystemMetrics(2)

                Else
                    'otherwise set the oChart region's margin to the chart's closest edge ie
                    'excluding the left margin INCLUDE rightward margin between
                    'left margin edge and SID
                    oChart.RightMargin = 2 * oChart.OnePixelSizeX + oChart.LeftMargin + modDLL.GetSystemMetrics(2) - oChart.FibonacciWidth - oChart.ChevronWidth
                    oSID.RightMargin = 2 * oChart.OnePixelSizeX + oChart.LeftMargin
                End If
            Else
                ' With the scale on the right, the chart uses a fixed 2-unit margin on both sides,
                ' and the SID gets the same margins converted by the chart's pixel size.
                oChart.LeftMargin = 2
                oChart.RightMargin = 2
                oSID.LeftMargin = oChart.LeftMargin * oChart.OnePixelSizeX
                oSID.RightMargin = oChart.RightMargin * oChart.OnePixelSizeX
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds everything for the current PC: clears the plots, refetches the series, replots with
    ''' the template, then reloads SID signals. It does nothing until symbol, data and analysis are
    ''' all loaded.
    ''' </summary>
    Public Sub ReLoad()
        Dim sNativeInfo As String = String.Empty
        Try
            If (moAnalysis Is Nothing = True) Or (moData Is Nothing = True) Or (moSymbol Is Nothing = True) Then Exit Sub

            Call EndPlot()
            moDP = moData.DPObject(mnPeriodicity, mnCompression)
            Call StartPlot(True, True)
            Call UpdateSignalPlots()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plots the price chart and the SID from the loaded data. SID redraw stays off until both are
    ''' configured and aligned. bApplyTemplate reapplies all template plots; bRefresh controls
    ''' whether the result is drawn at once.
    ''' </summary>
    Private Sub StartPlot(ByVal bApplyTemplate As Boolean, ByVal bRefresh As Boolean)
        If (moSymbol Is Nothing = True) Or (moData Is Nothing = True) Then Exit Sub

        SID.SetRedraw(False)

        Call StartPCD(moData)

        Call StartSID(moData.DPObject(mnPeriodicity, mnCompression))

        SyncPCDandSID(moChart, SID)

        If bApplyTemplate = True Then

            Call moChart.ApplyTemplate(False, True, CChartTemplate.enuTemplateUpdate.enuAllPlots)

        End If

        SID.SetRedraw(True)
        If bRefresh = True Then
            ' The chart is drawn again with the template's plots (as RightDateEx renders), e.g. a trade plan just attached.
            moGDI.Render()
            SID.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Clears the chart's data, analysis and series references while keeping its symbol info and
    ''' PC, so StartPCD can reinitialise it. The SID is emptied and loses its series.
    ''' </summary>
    Private Sub EndPlot()
        mlTickCount = 0

        Call moChart.Initialize(Nothing, Nothing, Nothing, moChart.SymbolInfo, moChart.SymbolInfoPureSymbol, mnPeriodicity, mnCompression)

        SID.Clear()
        SID.DP = Nothing
        SID.Refresh()

    End Sub

    ''' <summary>
    ''' SID signals are loaded only when symbol, data, analysis and series are all available.
    ''' </summary>
    Private Sub UpdateSignalPlots()
        If (moSymbol Is Nothing = True) Or (moData Is Nothing = True) Then Exit Sub

        If (moAnalysis Is Nothing = True Or moDP Is Nothing = True) Then Exit Sub
        SetSIDSignals()

    End Sub

    ''' <summary>
    ''' Configures the chart for the loaded data. The chart is hidden while it is reconfigured. A
    ''' chart with no key yet gets a chart-book key and is registered once with the GDI graph
    ''' manager; later calls only reinitialise it. Scales are then reset and the date window, bar
    ''' count and backtest range are reapplied.
    ''' </summary>
    Private Sub StartPCD(ByVal oData As CRTData)
        Dim oIOTGraphMgr As IOTGraphManager
        Dim sPrefix As String
        Dim tSymbolInfo As tSymbol

        If (moSymbol Is Nothing = True) Or (moData Is Nothing = True) Then Exit Sub
        With tSymbolInfo
            .sSymbol = moSymbol.Symbol
            .sCountry = moSymbol.Country
            .sExchange = moSymbol.Exchange
            .nSymbolType = moSymbol.SymType
            .sName = moSymbol.Name
        End With

        ' Without explicit pure symbol info the chart is given the loaded symbol's own identity.
        If mbPureSymbolSet = False Then mtPureSymbolInfo = tSymbolInfo
        moChart.Visible = False
        moChart.Move(0, 0, picPCD.Width, picPCD.Height)

        If Len(moChart.Key) = 0 Then

            moChart.Key = goChartBook.Key(moChart, tSymbolInfo.sSymbol, tSymbolInfo.sExchange, mnPeriodicity, mnCompression)

            moChart.Initialize(oData, moDP, moAnalysis, tSymbolInfo, mtPureSymbolInfo, mnPeriodicity, mnCompression)

            oIOTGraphMgr = moGDI
            oIOTGraphMgr.AddGraph(moChart, enuPCDChartZone.enuChartZone_Unknown)

        Else
            Call moChart.Initialize(oData, moDP, moAnalysis, mtPureSymbolInfo, moChart.SymbolInfoPureSymbol, mnPeriodicity, mnCompression)
        End If


        ' Reinitialising resets any zoom or offset. PeriodicityCompression saves and restores
        ' these values around ReLoad for that reason.
        Call moChart.ResetAdjustedScales(True, True)


        moChart.HistoryBarVisible = False
        moChart.HistoryBarDate = goGlobals.OT_Now

        moChart.DebugMode = goGlobals.goIni.LoadData("Global", "PCDDebug", False)

        moChart.RightDate = mdRightDate

        moChart.NumRec = mnDisplayNumBars
        ' Backtest dates exist only for focus-list symbols, so other symbols keep whatever range
        ' the chart already had.
        If moSymbol.InFocusList Then

            sPrefix = OTUtility2008.CPeriod.FieldPrefix(mnPeriodicity, mnCompression)

            moChart.BacktestStart = moSymbol.GetFieldDate(sPrefix & "BTStart")
            moChart.BacktestEnd = moSymbol.GetFieldDate("BTEnd")

        End If

        moChart.Visible = True

        RaiseEvent TitleChanged(Title())

    End Sub

    ''' <summary>
    ''' Resets the SID to the given series and scales it like the chart. The tree width is reset to
    ''' 30 so SyncPCDandSID can widen it to match the price area. The SID is hidden when the chart
    ''' speed is full chart creation.
    ''' </summary>
    Private Sub StartSID(ByVal oDP As IOTDP)
        SID.Clear()

        SID.DP = oDP

        SID.AddSIDToGraph()

        SID.RightTBO = TP.ConvertDateToTBO(mdRightDate) - moChart.AdjustDateOffsetTotal
        SID.NumDays = mnDisplayNumBars - 1 + moChart.AdjustDateScale - moChart.DateOffsetPixelToTBO
        SID.ChevronWidth = moChart.ChevronWidth

        'reset left to justify label text on left.
        SID.TreeWidth = 30
        SID.TreeIndentation = 2

        picSID.Visible = (goGlobals.ChartSpeed <> enuChartSpeed.enuFullChartCreation)
        SID.Visible = picSID.Visible

    End Sub

    ''' <summary>
    ''' Handles Delete and Return only when a graph is selected. The return value tells
    ''' ctlChart_KeyDown whether the key was consumed.
    ''' </summary>
    Public Function CheckKeyDown(ByRef KeyCode As Integer, ByVal Shift As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSelected As IOTGraph

            CheckKeyDown = False
            oSelected = moGraphMgr.SelectedGraph
            If oSelected Is Nothing Then Exit Function

            Select Case KeyCode
                Case System.Windows.Forms.Keys.Delete
                    If moChart Is Nothing = False Then Call moChart.DeleteGraph()
                    Call moGDI.Render()
                    CheckKeyDown = True

                Case System.Windows.Forms.Keys.Return
                    Call MenuGraphProperties(Me, moChart)
                    CheckKeyDown = True

                Case Else
                    CheckKeyDown = False
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Chooses what to edit: a selected drawing first, then a selected plot, otherwise the chart's
    ''' template. Focus returns to the chart control after the first two.
    ''' </summary>
    Public Sub MenuGraphProperties(ByVal oChartCtl As ctlChart, ByVal oChart As CChart)
        Dim sNativeInfo As String = String.Empty
        Try
            If (oChart Is Nothing = True) Then Exit Sub

            Dim oSelected As IOTGraph
            Dim oGraphMgr As IOTGraphManager
            Dim oSystem As IOTSystemPlotEx

            oGraphMgr = oChart
            oSelected = oGraphMgr.SelectedGraph
            If (oSelected Is Nothing = False) Then
                Call oChart.EditActiveGraph()
                Call oChartCtl.SetFocus()
                Exit Sub
            End If

            oSystem = oChart.SelectedPlot
            If (oSystem Is Nothing = False) Then
                Call oChart.EditPlot(oSystem, True)
                Call oChartCtl.SetFocus()
                Exit Sub
            End If

            ' Launch editor to edit the template
            modMain.goChartTemplateMgr.EditTemplate(oChart.Template, AppPath & "\" & "OT" & ".otd", CChartTemplateMgr.enuTemplateCategory.enuDefault, goGlobals.Mode)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ' Enable/disable popup/pulldown menu items

    Private Sub MenuPane()
        ' The "remove pane" item is enabled only when the last mouse position lies in an indicator
        ' zone, the range between enuChartZone_ORS_PPS and enuChartZone_PlusDI_MinusDI. Price and
        ' volume zones cannot be removed.
        Dim nZone As enuPCDChartZone

        If moChart Is Nothing Then Exit Sub

        nZone = moChart.ChartZoneFromPoint(mfMouseX, mfMouseY)
        moChartMenu.Menu("mnuPaneRemove").Enabled = ((nZone >= enuPCDChartZone.enuChartZone_ORS_PPS) And (nZone <= enuPCDChartZone.enuChartZone_PlusDI_MinusDI))

    End Sub

    Public Sub SetWindowState(ByVal nWindowState As System.Windows.Forms.FormWindowState)
        Dim sNativeInfo As String = String.Empty
        Try
            moChart.WindowState = nWindowState
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub PrintChart(ByVal bDisplayUI As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Call PrintChartPage(bDisplayUI)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hands out the chart, SID and GDI objects through ByRef parameters for printing code outside
    ''' this class.
    ''' </summary>
    Public Sub GetPrintObjects(ByRef oChart As CChart, ByRef oSID As ctlSID, ByRef oGDI As CGDIPlus)
        Dim sNativeInfo As String = String.Empty
        Try
            oChart = moChart
            oGDI = moGDI
            oSID = SID
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases everything held for the current symbol and leaves a fresh, empty chart. The
    ''' template, lock settings, synchronisation index and drawing visibility carry over to the new
    ''' chart, so the user's choices survive a symbol change. It returns at once when nothing is
    ''' loaded.
    ''' </summary>
    Public Sub Destruct()
        Dim sNativeInfo As String = String.Empty
        Try
            If Len(msSymbol) = 0 And moData Is Nothing And moAnalysis Is Nothing And moSymbol Is Nothing Then Exit Sub

            Dim bDrawingsVisible As Boolean
            Dim bLockTimeFrame As Boolean
            Dim nLockType As enuLockType
            Dim nSyncIdx As Integer
            Dim oIOTGraphMgr As IOTGraphManager
            Dim oTemplate As CChartTemplate
            Dim oEditMgr As ITradePlanManager

            oEditMgr = goBrokerManager.TradePlanManager
            If oEditMgr Is Nothing = False Then

                Call oEditMgr.CloseEditSession(msSymbol, msCountry, msExchange, mnSymbolType)

            End If

            ' A chart with a key was registered with the GDI graph manager in StartPCD and must be
            ' removed from it before it is terminated.
            If (Len(moChart.Key) > 0) Then
                oIOTGraphMgr = moGDI
                Call oIOTGraphMgr.DeleteGraph(CObj(moChart))
            End If
            Call EndPlot()

            ' References are freed on the servers with this control as the owner, matching the
            ' GetReference calls in Initialize. The field interest is removed before the data
            ' reference is released.
            If Not (goAnalyzeServer Is Nothing) And Not (moAnalysis Is Nothing) Then goAnalyzeServer.FreeReference(moAnalysis, Me)

            If Not (goDataServer Is Nothing) And Not (moData Is Nothing) Then
                moData.RemoveFieldInterest(mlFieldInterestHandle)
                mlFieldInterestHandle = 0
                goDataServer.FreeReference(moData, Me)
            End If

            'remove symbol from the system after it has been closed and from the focus list
            If Not goGlobals.ChartSpeed = enuChartSpeed.enuAllInFocus Then
                If goProfile Is Nothing = False Then
                    If Len(msSymbol) > 0 And goProfile.IsEODProfile Then
                        goOTProcessCallback.frmFocusListFreeObjectReference(msSymbol, msCountry, msExchange, mnSymbolType)
                    End If
                End If
            End If

            oTemplate = moChart.Template
            nSyncIdx = moChart.SynchronizationIndex
            nLockType = moChart.LockType
            bLockTimeFrame = moChart.LockTimeFrame
            bDrawingsVisible = moChart.LocksVisible

            moAnalysis = Nothing
            moData = Nothing

            moSymbol = Nothing
            moDP = Nothing
            moChart.Terminate()
            moChart = Nothing
            moGraphMgr = Nothing

            ' The new GDI object is not initialised here; Initialize replaces it and binds it to
            ' picPCD before use.
            moGDI.Terminate()
            moGDI = New CGDIPlus

            moChart = New CChart
            moGraphMgr = moChart
            moChart.Template = oTemplate

            moChart.LockType = nLockType
            moChart.LockTimeFrame = bLockTimeFrame
            moChart.SynchronizationIndex = nSyncIdx
            moChart.LocksVisible = bDrawingsVisible  'don't hide drawings that the user default was set to show
            msSymbol = ""
            msCountry = ""
            msExchange = ""
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the best strategy's voted signals and orders into the SID. When there is no best
    ''' strategy, each child strategy is added as its own top-level entry; otherwise the first
    ''' child's tree is built. If no signals exist the SID is simply cleared. Finally restores SID
    ''' redraw even if an exception escapes.
    ''' </summary>
    Private Sub SetSIDSignals()
        Dim alSig() As Integer
        Dim alFVG() As Integer
        Dim anClass() As Short
        Dim anRec() As Short
        Dim alTBO() As Integer
        Dim aoOrders() As COrderStrategy
        Dim atOrderRecs() As TypeOrderRec

        Try
            Dim oSignals As INSVotingSignals
            Dim N As Integer
            Dim lNumSignals As Integer
            Dim lNumOrders As Integer

            oSignals = moAnalysis.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)

            If oSignals Is Nothing = True Then
                SID.Clear()
                Exit Sub
            End If
            mlTickCount = oSignals.TickCount(mnPeriodicity, mnCompression)
            lNumSignals = oSignals.VotedSignals(mnPeriodicity, mnCompression, alSig, alFVG, anClass, anRec)
            lNumOrders = oSignals.GetOrders(mnPeriodicity, mnCompression, aoOrders)

            If SID Is Nothing = False Then

                SID.SetRedraw(False)

                SID.Clear()

                ' Signal records are converted to TBOs before the order records, because
                ' SetupOrderRecords searches the TBO array.
                Call GetTBOArraySignals(mnPeriodicity, mnCompression, alSig, alFVG, lNumSignals, alTBO)

                Call SetupOrderRecords(mnPeriodicity, mnCompression, alSig, alTBO, aoOrders, atOrderRecs, lNumSignals, lNumOrders)

                Call SID.SetSignals(lNumSignals, alSig, alTBO, lNumOrders, atOrderRecs)

                'set block header for the best strategy
                If goVote.BestStrategy = "" Then

                    For N = 0 To oSignals.NumChildSignals - 1
                        AddStrategyToSID(oSignals.ChildSignals(N))
                    Next

                Else
                    If oSignals.NumChildSignals > 0 Then

                        Call SetSIDTree(oSignals.ChildSignals(0), "", "")

                        Call SID.ElapseAllNodes()

                    End If

                End If

                SID.SetRedraw(True)
                Call SyncPCDandSID(moChart, SID)
                SID.Refresh()
            End If

        Finally

            SID.SetRedraw(True)

        End Try
    End Sub

    ''' <summary>
    ''' Adds one strategy as a coloured header row: light green when its vote passed, light grey
    ''' otherwise. Its first child's tree is placed under the strategy's unique id.
    ''' </summary>
    Private Sub AddStrategyToSID(ByVal oSignals As INSVotingSignals)
        Dim alSig() As Integer
        Dim alFVG() As Integer
        Dim anClass() As Short
        Dim anRec() As Short
        Dim alTBO() As Integer
        Dim aoOrders() As COrderStrategy
        Dim atOrderRecs() As TypeOrderRec

        Dim dColor As System.Drawing.Color
        Dim lNumOrders As Integer
        Dim lNumSignals As Integer

        lNumSignals = oSignals.VotedSignals(mnPeriodicity, mnCompression, alSig, alFVG, anClass, anRec)
        lNumOrders = oSignals.GetOrders(mnPeriodicity, mnCompression, aoOrders)

        Call GetTBOArraySignals(mnPeriodicity, mnCompression, alSig, alFVG, lNumSignals, alTBO)

        Call SetupOrderRecords(mnPeriodicity, mnCompression, alSig, alTBO, aoOrders, atOrderRecs, lNumSignals, lNumOrders)
        dColor = System.Drawing.ColorTranslator.FromOle(CInt(modUtility.TIIf(oSignals.VotedPassed = True, RGB(192, 255, 192), RGB(232, 232, 232))))
        SID.AddStrategy(oSignals.UniqueId, oSignals.UniqueId, "", oSignals.UniqueId, lNumSignals, alSig, alTBO, mnPeriodicity, mnCompression, dColor, lNumOrders, atOrderRecs)

        'Only add strategies that have vote results.  do not add secondary sets before the vote has occured
        If oSignals.NumChildSignals > 0 Then
            Call SetSIDTree(oSignals.ChildSignals(0), oSignals.UniqueId, "")

        End If
    End Sub

    ''' <summary>
    ''' Recursively adds a signals node and its descendants to the SID tree. Keys are built by
    ''' joining unique ids with ";": a node "B2" under parent key "S1" gets "S1;B2". A node without
    ''' a vote is added with no signals. Children are sorted before recursion so nodes with tracks
    ''' and filters come first.
    ''' </summary>
    Private Sub SetSIDTree(ByVal oSignals As INSVotingSignals, ByVal sParentKey As String, ByVal sTracksKey As String)
        If oSignals Is Nothing = True Then Exit Sub

        Dim alSig() As Integer
        Dim alFVG() As Integer
        Dim anClass() As Short
        Dim anRec() As Short
        Dim alTBO() As Integer
        Dim aoOrders() As COrderStrategy
        Dim aoSignalsList() As INSVotingSignals
        Dim atOrderRecs() As TypeOrderRec
        Dim lCount As Integer
        Dim lNumOrders As Integer
        Dim lNumSignals As Integer
        Dim sNewFiltersKey As String
        Dim sSignalsUniqueID As String

        With oSignals
            sSignalsUniqueID = .UniqueId
            If .HasVote Then
                sTracksKey = sParentKey & modUtility.TIIf(sParentKey = "", "", ";") & sSignalsUniqueID
                lNumSignals = .VotedSignals(mnPeriodicity, mnCompression, alSig, alFVG, anClass, anRec)
                lNumOrders = .GetOrders(mnPeriodicity, mnCompression, aoOrders)

                Call GetTBOArraySignals(mnPeriodicity, mnCompression, alSig, alFVG, lNumSignals, alTBO)

                Call SetupOrderRecords(mnPeriodicity, mnCompression, alSig, alTBO, aoOrders, atOrderRecs, lNumSignals, lNumOrders)
                SID.AddStrategyBlock(sSignalsUniqueID, .UniqueId, sParentKey, .UniqueId, lNumSignals, alSig, alTBO, mnPeriodicity, mnCompression, System.Drawing.Color.White, False, lNumOrders, atOrderRecs)

            Else
                sTracksKey = sParentKey & modUtility.TIIf(sParentKey = "", "", ";") & sSignalsUniqueID
                SID.AddStrategyBlock(sSignalsUniqueID, .UniqueId, sParentKey, .UniqueId, 0, alSig, alTBO, mnPeriodicity, mnCompression, System.Drawing.Color.White, True, 0, atOrderRecs)

            End If

            ' Systems are keyed under this block's own id so ExtractKey can recover the block name
            ' as the last segment when they are clicked.
            If .HasTracks Then
                'RECORDS KEY TO SYSTEMS IN VOTING BLOCK ONLY.
                sParentKey = sParentKey & modUtility.TIIf(sParentKey = "", "", ";") & sSignalsUniqueID
                Call AddSystemsToSID(oSignals, sParentKey)
            End If

            If .HasFilters Then
                'ALL STRATEGY BLOCK FILTERS.
                sNewFiltersKey = sParentKey & modUtility.TIIf(sParentKey = "", "", ";") & sSignalsUniqueID
                Call AddFiltersToSID(oSignals, sNewFiltersKey)

            End If

            ' A node with several children and no tracks becomes the parent key for its children,
            ' so they nest under it in the tree.
            If .NumChildSignals > 1 And Not .HasTracks Then
                sParentKey = sParentKey & modUtility.TIIf(sParentKey = "", "", ";") & sSignalsUniqueID
                sTracksKey = sParentKey
            End If

            Call SortChildSignals(oSignals, aoSignalsList)
            For lCount = 0 To .NumChildSignals - 1
                SetSIDTree(aoSignalsList(lCount), sParentKey, sTracksKey)
            Next

        End With

    End Sub

    ''' <summary>
    ''' Adds one SID row per track whose pass flag or passed flag is set; other tracks are not
    ''' shown. A track with no signals gets one-element placeholder arrays and a count of 0.
    ''' </summary>
    Private Sub AddSystemsToSID(ByVal oSignals As INSVotingSignals, ByVal sParentKey As String)
        Dim alTBO() As Integer
        Dim alFVG() As Integer
        Dim alSig() As Integer

        Dim lClass As Integer
        Dim N As Integer
        Dim lNumSig As Integer
        Dim lNumTracks As Integer

        lNumTracks = oSignals.NumTracks(mnPeriodicity, mnCompression)

        For N = 0 To lNumTracks - 1
            Dim sName As String
            Dim bPass As Boolean
            Dim bPassed As Boolean
            Dim nPeriodicity As enuPeriodicity
            Dim nCompression As Short


            ' Each track may have its own PC, which is returned by reference and used for the TBO
            ' conversion and the SID row.
            lNumSig = oSignals.TrackSignals(mnPeriodicity, mnCompression, N, sName, bPass, bPassed, nPeriodicity, nCompression, alSig, alFVG, lClass)

            If bPass = True Or bPassed = True Then
                If lNumSig > 0 Then
                    Call GetTBOArraySignals(nPeriodicity, nCompression, alSig, alFVG, lNumSig, alTBO)
                Else
                    ReDim alSig(0)
                    ReDim alTBO(0)
                End If
                SID.AddSystem(sName, sName, sParentKey, oSignals.UniqueId, lNumSig, alSig, alTBO, nPeriodicity, nCompression, System.Drawing.Color.White)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds the combined filter row first, when it has signals, then one row for each child filter
    ''' that has signals.
    ''' </summary>
    Private Sub AddFiltersToSID(ByVal oSignals As INSVotingSignals, ByVal sParentKey As String)
        Dim abLong() As Boolean
        Dim abShort() As Boolean
        Dim alTBO() As Integer

        Dim N As Integer
        Dim lNumChilds As Integer
        Dim lNumSig As Integer
        Dim sFilterKey As String


        lNumSig = oSignals.VotedFilter(mnPeriodicity, mnCompression, abLong, abShort)
        If lNumSig > 0 Then
            Call GetTBOArrayFilter(mnPeriodicity, mnCompression, abLong, abShort, lNumSig, alTBO)

            SID.AddFilter(sFilterKey, "Combined", sParentKey, oSignals.UniqueId, lNumSig, abLong, abShort, alTBO, mnPeriodicity, mnCompression, System.Drawing.Color.White)

        End If


        lNumChilds = oSignals.NumFilters(mnPeriodicity, mnCompression)
        For N = 0 To lNumChilds - 1
            Dim sName As String
            Dim sCaption As String

            lNumSig = oSignals.TrackFilter(mnPeriodicity, mnCompression, N, sName, sCaption, abLong, abShort)
            If lNumSig > 0 Then
                Call GetTBOArrayFilter(mnPeriodicity, mnCompression, abLong, abShort, lNumSig, alTBO)
                SID.AddFilter(sName, sCaption, sParentKey, oSignals.UniqueId, lNumSig, abLong, abShort, alTBO, mnPeriodicity, mnCompression, System.Drawing.Color.White)
            End If

        Next

    End Sub


    ''' <summary>
    ''' Converts signal record indexes to chart TBOs. On the chart's own PC each record maps
    ''' directly. For another PC, records are matched by date to the chart's series; unmatched
    ''' signals are dropped and the arrays compacted, so lNumSig is updated by reference. For
    ''' example, 5 signals with 2 unmatched leave 3. Returns whether any signals remain.
    ''' </summary>
    Private Function GetTBOArraySignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lNumSig As Integer, ByRef alTBO() As Integer) As Boolean
        Dim lCount As Integer

        GetTBOArraySignals = False
        ' Zero signals leave alTBO unallocated and return False; callers still pass the arrays on
        ' with the count of 0.
        If lNumSig = 0 Then Exit Function

        ReDim alTBO(lNumSig - 1)

        Dim N As Integer
        Dim lRec As Integer
        Dim oDP As IOTDP

        If nPeriodicity = moDP.Periodicity And nCompression = moDP.Compression Then
            For N = 0 To lNumSig - 1
                lRec = anRec(N)
                alTBO(N) = moDP.TBO(lRec)
            Next
            GetTBOArraySignals = True
        Else
            oDP = moDP.GetDP(enuDPConfirmation.enuFinal, nPeriodicity, nCompression)
            If oDP Is Nothing = True Then Exit Function

            For N = 0 To lNumSig - 1
                lRec = moDP.FindRecordByDate(oDP.Date(anRec(N)))
                If lRec >= 0 Then
                    alTBO(lCount) = moDP.TBO(lRec)
                    anSig(lCount) = anSig(N)
                    lCount = lCount + 1
                End If
            Next

            ' Arrays are shrunk only when some but not all signals matched. When none match the
            ' arrays keep their old size and lNumSig becomes 0.
            If lCount > 0 And lNumSig <> lCount Then
                ReDim Preserve alTBO(lCount - 1)
                ReDim Preserve anSig(lCount - 1)

            End If
            lNumSig = lCount
            GetTBOArraySignals = (lNumSig > 0)

        End If

    End Function

    ''' <summary>
    ''' Builds one order record per order, with entry and exit TBOs and their positions in the
    ''' signal TBO array. Nothing is built when there are no signals or no orders. For another PC,
    ''' an order whose four dates cannot all be found in the chart's series is left with default
    ''' values.
    ''' </summary>
    Private Sub SetupOrderRecords(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef alTBO() As Integer, ByRef aoOrders() As COrderStrategy, ByRef atOrderRecs() As TypeOrderRec, ByVal lNumSig As Integer, ByVal lNumOrders As Integer)
        If lNumSig <= 0 Then Exit Sub

        If lNumOrders <= 0 Then Exit Sub

        ReDim atOrderRecs(lNumOrders - 1)

        Dim M As Integer
        Dim lEntrySigRec As Integer
        Dim lExitSigRec As Integer
        Dim lSigEntrySigRec As Integer
        Dim lSigExitSigRec As Integer
        Dim oDPPC As IOTDP

        If nPeriodicity = moDP.Periodicity And nCompression = moDP.Compression Then
            For M = 0 To lNumOrders - 1

                Call SetupOrderRecord(aoOrders(M).nSigEntryRec, aoOrders(M).nEntryRec, aoOrders(M).nSigExitRec, aoOrders(M).nExitRec, lNumSig, alTBO, atOrderRecs(M))
                atOrderRecs(M).nEntryExecution = aoOrders(M).nEntryExecution
                atOrderRecs(M).bMechanical = aoOrders(M).bMechanical
                atOrderRecs(M).bLong = aoOrders(M).bLong

            Next
        Else
            oDPPC = moDP.GetDP(enuDPConfirmation.enuFinal, nPeriodicity, nCompression)

            If oDPPC Is Nothing = True Then Exit Sub

            For M = 0 To lNumOrders - 1
                lSigEntrySigRec = moDP.FindRecordByDate(oDPPC.Date(aoOrders(M).nSigEntryRec))
                lEntrySigRec = moDP.FindRecordByDate(oDPPC.Date(aoOrders(M).nEntryRec))
                lSigExitSigRec = moDP.FindRecordByDate(oDPPC.Date(aoOrders(M).nSigExitRec))
                lExitSigRec = moDP.FindRecordByDate(oDPPC.Date(aoOrders(M).nExitRec))
                If lSigEntrySigRec >= 0 And lEntrySigRec >= 0 And lSigExitSigRec >= 0 And lExitSigRec >= 0 Then
                    Call SetupOrderRecord(lSigEntrySigRec, lEntrySigRec, lSigExitSigRec, lExitSigRec, lNumSig, alTBO, atOrderRecs(M))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills one order record. An exit record that comes before its entry is replaced by the entry
    ''' TBO, so exits never precede entries. Each index search starts from the index found for the
    ''' previous step, which relies on alTBO being in ascending order.
    ''' </summary>
    Private Sub SetupOrderRecord(ByVal nSigEntryRec As Integer, ByVal nEntryRec As Integer, ByVal nSigExitRec As Integer, ByVal nExitRec As Integer, ByVal lNumSig As Integer, ByRef alTBO() As Integer, ByRef tOrderRec As TypeOrderRec)
        tOrderRec.lSigEntryTBO = moDP.TBO(nSigEntryRec)
        tOrderRec.lEntryTBO = moDP.TBO(nEntryRec)
        If nSigEntryRec <= nSigExitRec Then
            tOrderRec.lSigExitTBO = moDP.TBO(nSigExitRec)
        Else
            tOrderRec.lSigExitTBO = tOrderRec.lEntryTBO
        End If
        If nEntryRec <= nExitRec Then
            tOrderRec.lExitTBO = moDP.TBO(nExitRec)
        Else
            tOrderRec.lExitTBO = tOrderRec.lEntryTBO
        End If


        tOrderRec.lSigEntrySigIndex = FindLongBinarySearch(alTBO, tOrderRec.lSigEntryTBO, 0, lNumSig - 1)
        tOrderRec.lEntrySigIndex = FindLongBinarySearch(alTBO, tOrderRec.lEntryTBO, tOrderRec.lSigEntrySigIndex, lNumSig - 1)
        tOrderRec.lSigExitSigIndex = FindLongBinarySearch(alTBO, tOrderRec.lSigExitTBO, tOrderRec.lEntrySigIndex, lNumSig - 1)
        tOrderRec.lExitSigIndex = FindLongBinarySearch(alTBO, tOrderRec.lExitTBO, tOrderRec.lSigExitSigIndex, lNumSig - 1)


    End Sub
    ''' <summary>
    ''' Converts filter values to TBOs. On the chart's own PC the series' whole TBO array is used as
    ''' is. For another PC the N-th bar's date of that PC's series is matched to the chart's series;
    ''' unmatched entries are dropped and the long and short flags compacted with them. lNumSig is
    ''' updated by reference.
    ''' </summary>
    Private Function GetTBOArrayFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean, ByRef lNumSig As Integer, ByRef alTBO() As Integer) As Boolean
        Dim lCount As Integer

        GetTBOArrayFilter = False

        If lNumSig = 0 Then Exit Function

        Dim N As Integer
        Dim lRec As Integer
        Dim oDP As IOTDP

        If nPeriodicity <> moDP.Periodicity Or nCompression <> moDP.Compression Then
            ReDim alTBO(lNumSig - 1)
            oDP = moDP.GetDP(enuDPConfirmation.enuFinal, nPeriodicity, nCompression)

        Else
            'TRANSFER ALL DATA
            alTBO = moDP.ArrTBO
            GetTBOArrayFilter = True
            Exit Function
        End If


        If oDP Is Nothing Then Exit Function

        For N = 0 To lNumSig - 1
            lRec = moDP.FindRecordByDate(oDP.Date(N))

            If lRec >= 0 Then
                alTBO(lCount) = moDP.TBO(lRec)
                abLong(lCount) = abLong(N)
                abShort(lCount) = abShort(N)
                lCount = lCount + 1
            End If
        Next

        If lCount > 0 And lNumSig <> lCount Then
            ReDim Preserve alTBO(lCount - 1)
            ReDim Preserve abLong(lCount - 1)
            ReDim Preserve abShort(lCount - 1)

        End If
        lNumSig = lCount

        GetTBOArrayFilter = (lNumSig > 0)

    End Function

    ''' <summary>
    ''' Copies the children into aoSignals and bubble-sorts them by descending score: 1 for tracks,
    ''' 1 for filters, and 1 for having no vote. A child with tracks and filters and a vote scores
    ''' 2; one with only no vote scores 1. Swapping only on a strictly higher score keeps ties in
    ''' their original order.
    ''' </summary>
    Private Sub SortChildSignals(ByVal oSignals As INSVotingSignals, ByRef aoSignals() As INSVotingSignals)
        ' With no children aoSignals is left as passed in; SetSIDTree's loop then runs zero times
        ' and does not read it.
        If oSignals.NumChildSignals = 0 Then Exit Sub

        ReDim aoSignals(oSignals.NumChildSignals - 1)

        Dim bSwapped As Boolean
        Dim lCount As Integer
        Dim lValue1 As Integer
        Dim lValue2 As Integer
        Dim oTemp As INSVotingSignals

        For lCount = 0 To oSignals.NumChildSignals - 1
            aoSignals(lCount) = oSignals.ChildSignals(lCount)
        Next

        Do
            bSwapped = False

            For lCount = 0 To oSignals.NumChildSignals - 2
                lValue1 = modUtility.TIIf(aoSignals(lCount).HasTracks = True, 1, 0) + modUtility.TIIf(aoSignals(lCount).HasFilters = True, 1, 0) + modUtility.TIIf(aoSignals(lCount).HasVote = True, 0, 1)

                lValue2 = modUtility.TIIf(aoSignals(lCount + 1).HasTracks = True, 1, 0) + modUtility.TIIf(aoSignals(lCount + 1).HasFilters = True, 1, 0) + modUtility.TIIf(aoSignals(lCount + 1).HasVote = True, 0, 1)
                If lValue2 > lValue1 Then
                    oTemp = aoSignals(lCount)
                    aoSignals(lCount) = aoSignals(lCount + 1)
                    aoSignals(lCount + 1) = oTemp
                    bSwapped = True
                End If

            Next
        Loop While bSwapped

    End Sub

    ''' <summary>
    ''' Clears the SID when the analysis server clears results; the tick count is reset to match.
    ''' </summary>
    Private Sub ClearSignals()
        mlTickCount = 0
        SID.Clear()
        SID.Refresh()

    End Sub

    ''' <summary>
    ''' Saves this chart's drawings for the current symbol and day in a SQL Server table through
    ''' ADO. The connection settings come from the INI. The row for today and this symbol is opened
    ''' with a pessimistic lock; if none exists a new row is added with fixed defaults. The blob
    ''' column is then rewritten.
    ''' </summary>
    Private Sub SaveInMSSQLDB()
        Dim oConn As ADODB.Connection
        Dim oRS As ADODB.Recordset
        Dim oCmd As ADODB.Command
        Dim sConn As String
        Dim vBlob As Object


        oConn = New ADODB.Connection
        oRS = New ADODB.Recordset
        goMouse.Busy()


        sConn = "Provider=" & _
        goGlobals.goIni.LoadData("JavaChart", "Provider", "SQLOLEDB.1") & _
            ";Network Library=" & _
            goGlobals.goIni.LoadData("JavaChart", "Network Library", "DBMSSOCN") & _
        ";Data Source=" & _
        goGlobals.goIni.LoadData("JavaChart", "Data Source", "DBServer") & _
            ";Initial Catalog=" & _
            goGlobals.goIni.LoadData("JavaChart", "Initial Catalog", "SignalWatchTest") & _
        ";User ID=" & _
            goGlobals.goIni.LoadData("JavaChart", "User ID", "") & _
        ";Password=" & _
        goGlobals.goIni.LoadData("JavaChart", "Password", "") & _
        ";Connect Timeout=15;Application Name=OT2003;"
        Call oConn.Open(sConn)

        oCmd = New ADODB.Command
        oCmd.ActiveConnection = oConn
        ' The symbol is a bound parameter of at most 255 wide characters; today's date is part of
        ' the command text.
        oCmd.CommandText = "SELECT * FROM [Premium Charts] WHERE Date='" & Now().Date & "' AND ID='JavaChart' AND Symbol=?"
        oCmd.Parameters.Append(oCmd.CreateParameter("Symbol", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, msSymbol))
        Call oRS.Open(oCmd, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)

        'Now insert the data
        If (oRS.EOF = True) Or (oRS.BOF = True) Then
            Call oRS.AddNew()
            oRS.Fields("Symbol").Value = msSymbol
            oRS.Fields("SymbolName").Value = moSymbol.Name
            oRS.Fields("Date").Value = Now().Date
            oRS.Fields("Id").Value = "JavaChart"
            oRS.Fields("SWIndex").Value = 0
            oRS.Fields("ChartType").Value = 0

        End If

        vBlob = GetGOsBBlob(True)
        ' The column is set to null before AppendChunk so the new blob replaces the old value
        ' instead of extending it.
        oRS.Fields("GraphicalObjects").Value = DBNull.Value

        oRS.Fields("GraphicalObjects").AppendChunk(vBlob)

        oRS.Update()
        oRS.UpdateBatch(ADODB.AffectEnum.adAffectAll)
        oRS.Close()
        oRS = Nothing

        oConn.Close()
        oConn = Nothing
        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Collects the settings of every drawing on the chart except tags and the chart graph itself.
    ''' Each one is copied into a fresh byte array and added with its area name from AreaIDString.
    ''' </summary>
    Private Function GetGOsBBlob(ByVal bSignals As Boolean) As Object
        Dim byBlobS() As Byte
        Dim lCount As Integer
        Dim byBlobsize As Integer
        Dim oGraph As IOTGraph
        Dim oBBGO As CPersistenceGO
        Dim vBlob As Object

        oBBGO = New CPersistenceGO

        For Each oGraph In moChart.Graphs

            If oGraph.Type <> enuGraphType.enuGraphType_Tag Then
                If Not (oGraph.Type = enuGraphType.enuGraphType_Chart) Then

                    vBlob = oGraph.GetSettings()

                    If Not (vBlob Is Nothing) Then
                        ' The settings blob is handled as a Byte array; its length is its upper
                        ' bound plus one.
                        byBlobsize = UBound(CType(vBlob, Byte())) + 1
                        ReDim byBlobS(byBlobsize - 1)
                        For lCount = 0 To byBlobsize - 1
                            'Map the bytes to a new array based on field list
                            byBlobS(lCount) = CType(vBlob, Byte())(lCount)
                        Next lCount
                        Call oBBGO.AddSBlob2BBlob(byBlobS, byBlobsize, AreaIDString(CInt(oGraph.GetProperties(-9999))))
                    End If
                End If
            End If
        Next

        GetGOsBBlob = oBBGO.BBlob

    End Function


    ''' <summary>
    ''' Updates the context menu and the toolbar for the current state. Every listed item is
    ''' disabled when there are no bars. In game and mixed modes the alert items follow a stricter
    ''' flag. Delete and properties need a selected drawing or plot. "Set as Alert Line" applies
    ''' only to support, resistance and point-and-figure support/resistance drawings, and its
    ''' caption toggles between set and reset.
    ''' </summary>
    Friend Sub UpdateUI()
        Dim asMenu() As String
        Dim bExportEnable As Boolean
        Dim bEnable As Boolean
        Dim bDrawEnable As Boolean
        Dim bGraphEnable As Boolean
        Dim lCount As Integer
        Dim oGraph As IOTGraph


        bEnable = Me.NumBars > 0
        ReDim asMenu(13)
        asMenu(0) = "mnuAddAlert"
        asMenu(1) = "mnuPrint"
        asMenu(2) = "mnuLine"
        asMenu(3) = "mnuSegment"
        asMenu(4) = "mnuRay"
        asMenu(5) = "mnuSupport"
        asMenu(6) = "mnuTextLabel"
        asMenu(7) = "mnuAlert"
        asMenu(8) = "mnuEights"
        asMenu(9) = "mnuAddSignal"
        asMenu(10) = "mnuDeleteGraph"
        asMenu(11) = "mnuDeleteAllAnnotations"
        asMenu(12) = "mnuSetAsAlertLine"
        asMenu(13) = "mnuGraphProperties"


        For lCount = 0 To UBound(asMenu)
            moChartMenu.Menu(asMenu(lCount)).Enabled = bEnable
        Next

        ' Alert items are disabled in mixed mode even when bars exist; the override below applies
        ' only in game and mixed modes.
        bExportEnable = bEnable And goGlobals.Mode <> enuMode.enuMixedpopex

        'if not in focuslist then add alert is disabled
        If goGlobals.Mode = enuMode.enuGameMode Or goGlobals.Mode = enuMode.enuMixedpopex Then
            moChartMenu.Menu("mnuAlert").Enabled = bExportEnable
            moChartMenu.Menu("mnuAddAlert").Enabled = bExportEnable
            moChartMenu.Menu("mnuSetAsAlertLine").Enabled = bExportEnable
        End If


        If bEnable = False Then Exit Sub 'do we have data to draw
        oGraph = moGraphMgr.SelectedGraph
        bDrawEnable = (oGraph Is Nothing = False)
        bGraphEnable = (moChart.SelectedPlot Is Nothing = False)

        moChartMenu.Menu("mnuDeleteGraph").Enabled = bDrawEnable Or bGraphEnable
        goToolBars.TB.DrawingPropertiesEnabled = bDrawEnable Or bGraphEnable

        moChartMenu.Menu("mnuSetAsAlertLine").Enabled = bDrawEnable And goGlobals.Mode <> enuMode.enuGameMode
        If bDrawEnable = False Then Exit Sub


        If oGraph.Type = enuGraphType.enuGraphType_Supports Or oGraph.Type = enuGraphType.enuGraphType_Resistances Or oGraph.Type = enuGraphType.enuGraphType_PF_Support_Resistance Then
            moChartMenu.Menu("mnuSetAsAlertLine").Enabled = goGlobals.Mode <> enuMode.enuGameMode
            moChartMenu.Menu("mnuSetAsAlertLine").Text = modUtility.TIIf(CBool(oGraph.GetProperties(108)), "Reset Alert Line", "Set as Alert Line")
        Else
            moChartMenu.Menu("mnuSetAsAlertLine").Enabled = False
        End If

    End Sub


    ''' <summary>
    ''' Date used when creating an alert. Real-time profiles use the current time. Otherwise the
    ''' close of the last bar's session is used, moved to the next day's close if that close falls
    ''' before the bar, and capped at the current time. With no bars, or in game or mixed mode, the
    ''' current time is used.
    ''' </summary>
    Private Function GetAlertCreateDate() As Date
        Dim dUseDate As Date
        Dim dDate As Date

        If goProfile.ProfileMode = enuProfileMode.enuRealTime Then
            dUseDate = goGlobals.OT_Now
        Else
            dDate = #1/1/1970#
            If Not (moDP Is Nothing) Then
                If moDP.NumRec > 0 Then
                    dDate = moDP.Date(moDP.NumRec - 1)
                End If
            End If
            If goGlobals.Mode = enuMode.enuGameMode Or goGlobals.Mode = enuMode.enuMixedpopex Then
                'user should always be allowed to view alerts(for valid symbols) in real time and create them
                'in the alert list
                dDate = goGlobals.OT_Now

            End If
            ' The default date stays below this threshold only when no bar was read, which routes
            ' that case to the current time.
            If dDate < #2/1/1970# Then
                dUseDate = goGlobals.OT_Now
            Else
                ' Return the date of the last trading session
                dUseDate = TP.MakeCloseDate(dDate)
                If dUseDate < dDate Then
                    dUseDate = TP.MakeCloseDate(dDate.AddDays(1))
                End If
            End If
            'the max alertcreate date the user should set to is now()
            If (dUseDate > goGlobals.OT_Now) Then dUseDate = goGlobals.OT_Now
        End If
        GetAlertCreateDate = dUseDate

    End Function

    ''' <summary>
    ''' Pattern alerts always count as alerts. Support, resistance and point-and-figure lines count
    ''' when their alert-line property is set or their tag is non-negative. Every other graph type
    ''' does not.
    ''' </summary>
    Private Function IsAlertGraphType(ByVal oGraph As IOTGraph) As Boolean
        If oGraph Is Nothing Then
            IsAlertGraphType = False
        Else
            If oGraph.Type = enuGraphType.enuGraphType_PatternAlert Then
                IsAlertGraphType = True
            Else
                If oGraph.Type = enuGraphType.enuGraphType_Supports Or oGraph.Type = enuGraphType.enuGraphType_Resistances Or oGraph.Type = enuGraphType.enuGraphType_PF_Support_Resistance Then
                    IsAlertGraphType = CBool(oGraph.GetProperties(108)) Or (CLng(oGraph.GetTag) >= 0)
                Else
                    IsAlertGraphType = False
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Graphs that are not persistent are valid on any PC. Persistent ones belong only to the PC
    ''' recorded in their properties.
    ''' </summary>
    Private Function IsPCValidGraph(ByVal oGraph As IOTGraph) As Boolean
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        If IsPersistentGraph(oGraph.Type) = False Then
            IsPCValidGraph = True
        Else
            nPeriodicity = CInt(oGraph.GetProperties(-9998))
            nCompression = CShort(oGraph.GetProperties(-9997))
            IsPCValidGraph = (nPeriodicity = mnPeriodicity) And (nCompression = mnCompression)
        End If

    End Function

    ''' <summary>
    ''' Graph types that carry their own PC and can be saved; IsPCValidGraph compares their PC with
    ''' the chart's.
    ''' </summary>
    Private Function IsPersistentGraph(ByVal nType As enuGraphType) As Boolean
        IsPersistentGraph = (nType = enuGraphType.enuGraphType_PatternAlert) Or _
        (nType = enuGraphType.enuGraphType_Trendline) Or _
        (nType = enuGraphType.enuGraphType_Supports) Or _
        (nType = enuGraphType.enuGraphType_Resistances) Or _
        (nType = enuGraphType.enuGraphType_FibonacciRet) Or _
        (nType = enuGraphType.enuGraphType_Signal) Or _
        (nType = enuGraphType.enuGraphType_PF_Support_Resistance) Or _
        (nType = enuGraphType.enuGraphType_FibonaciFan) Or _
        (nType = enuGraphType.enuGraphType_FibonaciProj)

    End Function

    ''' <summary>
    ''' Maps a chart zone to the area name stored with a saved drawing. Price and volume zones use
    ''' fixed names, indicator zones use their plot caption, and any other zone gives "". AreaIdEnum
    ''' performs the reverse mapping.
    ''' </summary>
    Private Function AreaIDString(ByVal nArea As enuPCDChartZone) As String
        Dim sArea As String

        Select Case nArea
            Case enuPCDChartZone.enuChartZone_CandleStick    'PriceYAxisArea
                sArea = "|PRICE|"
            Case enuPCDChartZone.enuChartZone_Volume    'VolumeYAxisArea
                sArea = "|VOLUME|"
            Case enuPCDChartZone.enuChartZone_ORS_PPS To enuPCDChartZone.enuChartZone_PlusDI_MinusDI
                sArea = moGraphMgr.OTPicture.PlotCaption(nArea)
            Case Else
                sArea = ""
        End Select

        AreaIDString = sArea
    End Function

    ''' <summary>
    ''' Reverse of AreaIDString. Fixed names are compared after upper-casing; captions are compared
    ''' case-insensitively across the indicator zone range. Anything unmatched gives
    ''' enuChartZone_Unknown.
    ''' </summary>
    Private Function AreaIdEnum(ByVal sAreaId As String) As enuPCDChartZone
        Dim nArea As enuPCDChartZone
        Dim sID As String

        AreaIdEnum = enuPCDChartZone.enuChartZone_Unknown
        Select Case UCase(sAreaId)
            Case "|PRICE|"
                AreaIdEnum = enuPCDChartZone.enuChartZone_CandleStick
            Case "|VOLUME|"
                AreaIdEnum = enuPCDChartZone.enuChartZone_Volume

            Case Else

                For nArea = enuPCDChartZone.enuChartZone_ORS_PPS To enuPCDChartZone.enuChartZone_PlusDI_MinusDI
                    sID = moGraphMgr.OTPicture.PlotCaption(nArea)
                    If StrComp(sAreaId, sID, CompareMethod.Text) = 0 Then
                        AreaIdEnum = nArea
                        Exit For
                    End If
                Next

        End Select

    End Function

    ''' <summary>
    ''' Toggles a system track on left click. The signals are narrowed to sBlock when one is given,
    ''' and the track is located by unique id. The strategy is the best strategy, else sStrategy,
    ''' else the first child of the signals. Any missing signals, series or strategy stops the
    ''' method silently.
    ''' </summary>
    Private Function ClickSystem(ByVal sStrategy As String, ByVal sBlock As String, ByVal sSystemName As String, ByVal sUniqueID As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim oDP As INSDP
        Dim oPCTSet As INSVotingSignals
        Dim oSignals As INSVotingSignals
        Dim oStrategy As INSStrategyBlock
        Dim oSym As INSSymbol

        'RETURN: True means tell the client that escape has been pressed.

        oSignals = moAnalysis.SignalsPC(sStrategy, nPeriodicity, nCompression)

        If oSignals Is Nothing = True Then Exit Function

        If sBlock <> "" Then oSignals = oSignals.GetSignals(sBlock)

        If oSignals Is Nothing = True Then Exit Function

        oDP = moDP.GetDP(enuDPConfirmation.enuFinal, nPeriodicity, nCompression)

        If oDP Is Nothing = True Then Exit Function

        'FIND SYSTEM IN SIGNALS EXPLICITLY FROM SIGNALS'
        'IF WE FIND IT WE TOGGLE ITS INTEREST VALUE CALL THE PLOTTING ROUTINE
        oSym = moSymbol

        oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
        oPCTSet = moChart.FindSystemSource(oSignals, sUniqueID)
        If Not (oPCTSet Is Nothing) Then
            If goVote.BestStrategy = "" Then
                If sStrategy <> "" Then
                    oStrategy = goVote.GetStrategyByUniqueID(sStrategy)
                Else
                    oStrategy = goVote.GetStrategyByUniqueID(oSignals.ChildSignals(0).UniqueId)
                End If
            Else
                oStrategy = goVote.GetStrategyByUniqueID(goVote.BestStrategy)
            End If

            If Not (oStrategy Is Nothing) Then
                If nButton = System.Windows.Forms.MouseButtons.Left Then
                    oStrategy.ClickTrack(enuSigClickCommand.OSIG_CLICK_DOWN, modUtility.TIIf(nShift = Keys.Shift, 1, 0), oPCTSet.UniqueId, oDP, oPCTSet, nPeriodicity, nCompression, sSystemName, enuTrackType.enuTTIndicator)

                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Same as ClickSystem for filter tracks, except the strategy is resolved from sStrategy or the
    ''' first child without consulting the best strategy.
    ''' </summary>
    Private Function ClickFilter(ByVal sStrategy As String, ByVal sBlock As String, ByVal sFilterName As String, ByVal sUniqueID As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim oDP As INSDP
        Dim oPCTSet As INSVotingSignals
        Dim oSignals As INSVotingSignals
        Dim oStrategy As INSStrategyBlock
        Dim oSym As INSSymbol

        'RETURN: True means tell the client that escape has been pressed.

        oSignals = moAnalysis.SignalsPC(sStrategy, nPeriodicity, nCompression)

        If oSignals Is Nothing Then Exit Function
        If sBlock <> "" Then oSignals = oSignals.GetSignals(sBlock)
        If oSignals Is Nothing Then Exit Function

        oDP = moDP.GetDP(enuDPConfirmation.enuFinal, nPeriodicity, nCompression)

        If oDP Is Nothing Then Exit Function

        oSym = moSymbol
        oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)

        oPCTSet = moChart.FindFilterSource(oSignals, sUniqueID)
        If Not (oPCTSet Is Nothing) Then
            If sStrategy <> "" Then
                oStrategy = goVote.GetStrategyByUniqueID(sStrategy)
            Else
                oStrategy = goVote.GetStrategyByUniqueID(oSignals.ChildSignals(0).UniqueId)
            End If

            If Not (oStrategy Is Nothing) Then
                If nButton = System.Windows.Forms.MouseButtons.Left Then
                    oStrategy.ClickTrack(enuSigClickCommand.OSIG_CLICK_DOWN, modUtility.TIIf(nShift = Keys.Shift, 1, 0), oPCTSet.UniqueId, oDP, oPCTSet, nPeriodicity, nCompression, sFilterName, enuTrackType.enuTTIndicator)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the part of a ";"-separated key at nKeyIndex, or the last part when nKeyIndex is
    ''' negative. For "a;b;c", index 0 gives "a" and -1 gives "c". An index past the last part gives
    ''' "", for example index 5 on "a;b".
    ''' </summary>
    Private Function ExtractKey(ByVal sCompositeKey As String, ByVal nKeyIndex As Integer) As String
        Dim nIndex As Integer
        Dim nLastIndex As Integer
        Dim nPos As Integer
        Dim nStartPos As Integer
        Dim sKey As String

        ' A negative index is turned into a very large one, so the loop runs until no separator is
        ' left, which is the last segment.
        nLastIndex = modUtility.TIIf(nKeyIndex < 0, 30000, nKeyIndex)
        nStartPos = 1
        For nIndex = 0 To nLastIndex

            sKey = Mid$(sCompositeKey, nStartPos)
            nPos = InStr(nStartPos, sCompositeKey, KEY_SEP, CompareMethod.Binary)
            If nPos <= 0 Or nIndex = nLastIndex Then
                Exit For

            Else

                nStartPos = nPos + 1
            End If
        Next
        ' The loop ends early when the key has fewer parts; a non-negative index that was not
        ' reached returns "".
        If nKeyIndex >= 0 And nIndex <> nKeyIndex Then
            ExtractKey = ""

        Else
            nPos = InStr(1, sKey, KEY_SEP, CompareMethod.Binary)
            If nPos > 0 Then
                sKey = sKey.Substring(0, nPos - 1)
            End If
            ExtractKey = sKey

        End If

    End Function

    ''' <summary>
    ''' Joins the first nNumParams values with commas, for example 1.5 and 2 give "1.5,2". A count
    ''' of 0 returns an empty string, since sParams is never assigned.
    ''' </summary>
    Private Function Parameters2String(ByRef afParams() As Single, ByVal nNumParams As Integer) As String
        Dim N As Integer
        Dim sParams As String

        If nNumParams > 0 Then
            For N = 0 To nNumParams - 1
                sParams = sParams & afParams(N) & ","
            Next
            sParams = sParams.Substring(0, Len(sParams) - 1)
        End If
        Parameters2String = sParams

    End Function

    Private Sub CompareFLSidSig(ByVal sPrefix As String)
    End Sub

    ''' <summary>
    ''' The left date is the date nNumBarsDisplayed - 1 TBOs before the right date on the current
    ''' calendar. For example, a right date at TBO 500 with 100 bars gives TBO 401. With no data, no
    ''' symbol or a bar count that is not positive, left and right are equal.
    ''' </summary>
    Private Sub CalculateLeftDate()
        Dim lNumRec As Integer
        Dim oTP As INSTradePeriodPC

        If moData Is Nothing = True Or moSymbol Is Nothing = True Or NumBarsDisplayed <= 0 Then
            mdLeftDate = mdRightDate
        Else
            oTP = TP
            lNumRec = oTP.ConvertDateToTBO(mdRightDate)
            lNumRec = lNumRec - NumBarsDisplayed + 1
            mdLeftDate = oTP.ConvertTBOToDate(lNumRec)
        End If

    End Sub

    ''' <summary>
    ''' Recursive binary search over an ascending TBO array between lStart and lEnd inclusive;
    ''' returns the matching index or -1. The "/" gives a Double that is rounded on assignment, so
    ''' the range 0 to 3 probes index 2.
    ''' </summary>
    Private Function FindLongBinarySearch(ByRef alValues() As Integer, ByVal lValue As Integer, ByVal lStart As Integer, ByVal lEnd As Integer) As Integer
        Dim lMid As Integer


        If lEnd < lStart Then
            FindLongBinarySearch = -1
        Else
            lMid = (lEnd + lStart) / 2
            If lMid < 0 Then
                FindLongBinarySearch = -1
            Else

                If lValue = alValues(lMid) Then
                    FindLongBinarySearch = lMid

                    Exit Function
                End If

                If lValue < alValues(lMid) Then
                    FindLongBinarySearch = FindLongBinarySearch(alValues, lValue, lStart, lMid - 1)
                ElseIf lValue > alValues(lMid) Then
                    FindLongBinarySearch = FindLongBinarySearch(alValues, lValue, lMid + 1, lEnd)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Splitter thickness used in the pane layout: 0 in Popex mode, otherwise 2. Before goGlobals
    ''' exists the property returns the Integer default of 0.
    ''' </summary>
    Private ReadOnly Property SPLITTER_HEIGHT() As Integer
        Get
            If (goGlobals Is Nothing) Then
                Exit Property
            ElseIf goGlobals.Mode = enuMode.enuPopex Then
                Return 0
            Else
                Return 2
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decides whether Initialize must queue analysis. Normal chart speed or on-demand mode always
    ''' does. Otherwise, symbols the process callback flags for a backtest also do. After that,
    ''' all-in-focus speed requires analysis only when no signals exist, and simple charting only
    ''' when loading saved signals fails.
    ''' </summary>
    Private Function IsAnalyzeRequired() As Boolean
        If goGlobals.ChartSpeed = enuChartSpeed.enuNormal Or goGlobals.OnDemand Then
            IsAnalyzeRequired = True
            Exit Function
        End If

        'ALWAYS GENERATE SIGNALS FOR CALLERS
        If goOTProcessCallback.NeedToRunSignalOnSymbol(moSymbol, enumRunType.tendTypeBacktest, goVote.SettingsDate) = True Then
            IsAnalyzeRequired = True
            Exit Function
        End If

        If goGlobals.ChartSpeed = enuChartSpeed.enuAllInFocus Then
            If moAnalysis.SignalsExists = False Then
                IsAnalyzeRequired = True
                Exit Function
            End If
        ElseIf goGlobals.ChartSpeed = enuChartSpeed.enuSimpleCharting Then
            ' LoadSignals actually loads saved signals into the analysis object, so in simple
            ' charting this check also prepares the signals that NotifyVote then shows.
            If moAnalysis.LoadSignals(moData) = False Then
                IsAnalyzeRequired = True
                Exit Function
            End If
        End If

        IsAnalyzeRequired = False

    End Function

End Class
