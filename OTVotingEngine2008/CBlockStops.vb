Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals

''' <summary>The Orders block: turns the voted signals into orders with stop exits.</summary>
<Serializable()> Public Class CBlockStops
    Inherits CBlockSettingsBase


    ''' <summary>When the exit of an order is executed.</summary>
    Public Enum enumExitExecution
        ''' <summary>
        ''' The values are saved as integers under Exits/ExitExecution, and 0 (exit on close) is the
        ''' default when loading.
        ''' </summary>
        eExitOnClose = 0
        eExitOnNextOpen = 1
    End Enum

    ''' <summary>
    ''' Opposite voted signals exit orders unless this is turned off.
    ''' </summary>
    Private mbReversingSignals As Boolean = True
    Private mnExitExecution As enumExitExecution
    Private mnOptimizeExitsBy As enuCalculationType
    ''' <summary>
    ''' mdtStops holds one row per stop (Number, ProgID, Active) and mdtParameters one row per
    ''' parameter value (Number, Parameter, Value); the two tables are linked by Number. Both are
    ''' built by NewStopTables when first needed.
    ''' </summary>
    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    Private mbCacheExits As Boolean = True

    ''' <summary>True when an opposite voted signal exits the open order.</summary>
    Public Property ReversingSignals() As Boolean
        Get
            Return mbReversingSignals
        End Get
        Set(ByVal Value As Boolean)
            mbReversingSignals = Value
        End Set
    End Property

    ''' <summary>True when computed exits are kept between calls (until ResetCache).</summary>
    Public Property CacheExits() As Boolean
        Get
            Return mbCacheExits
        End Get
        Set(ByVal Value As Boolean)
            mbCacheExits = Value
        End Set
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            ' The Orders block may close a branch as its last block.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Turns the voted signals on records nBeg to nEnd into orders with their stop exits; returns
    ''' the number of orders in aoOrders. An order enters on the close of its signal's bar and exits at
    ''' the first of: an opposite signal (ReversingSignals), an exit signal (anExitSig), the earliest
    ''' active stop, or the end of the range (the order stays open, with its stops' levels). Entry and
    ''' exit are marked in anSig, and the signals inside a trade are cleared.
    ''' </summary>
    Friend Function ApplyStops(ByVal oDP As CNSDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As COrderStrategy, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bUseReinforcingSignals As Boolean, ByVal bOptimize As Boolean, ByVal bMechanicalExits As Boolean, ByVal bOneOrderOnly As Boolean) As Integer
        Dim aoStops As List(Of CStopBase)
        Dim colOrders As New List(Of COrderStrategy)
        Dim oOrder As COrderStrategy
        Dim tExit As INSStops.TypeExitInfo
        Dim tProfit As TypeProfit
        Dim nRec As Integer, nExitRec As Integer, nExitCode As Integer, nOpposite As Integer
        Dim fExitLevel As Single
        Dim bLong As Boolean

        ' The tables are created on first use, so a block never given stops runs with an empty
        ' stop list.
        If mdtStops Is Nothing Then NewStopTables()
        aoStops = CreateStops(mdtStops, mdtParameters, oDP)
        ' nEnd is clipped to the last index valid in both the signals and the data. With nNumSig =
        ' 500, NumRec = 480 and nEnd = 600, nEnd becomes 479.
        nEnd = Math.Min(nEnd, Math.Min(nNumSig, oDP.NumRec) - 1)
        nRec = Math.Max(nBeg, 0)
        Do While nRec <= nEnd
            bLong = (anSig(nRec) And SIG_LONG) <> 0
            ' bLong equals "has short" only when both direction bits or neither are set; such bars
            ' open no order.
            If bLong = ((anSig(nRec) And SIG_SHORT) <> 0) Then
                nRec += 1
                Continue Do
            End If
            nOpposite = If(bLong, SIG_SHORT, SIG_LONG)
            ' Until something earlier is found, the order runs to the end of the range and is
            ' marked as open at end of data.
            nExitRec = nEnd
            nExitCode = SIG_EXIT_ENDOFDATA
            fExitLevel = 0
            ' The first later bar with an opposite signal (when reversing is on) or with an exit
            ' signal ends the order. On the same bar, the reversal is checked first.
            For nIndex As Integer = nRec + 1 To nEnd
                If mbReversingSignals AndAlso (anSig(nIndex) And nOpposite) <> 0 Then
                    nExitRec = nIndex : nExitCode = SIG_EXIT_REVERSING : Exit For
                ElseIf Not anExitSig Is Nothing AndAlso nIndex < anExitSig.Length AndAlso anExitSig(nIndex) <> 0 Then
                    nExitRec = nIndex : nExitCode = SIG_EXIT_SYSTEMDEFINED : Exit For
                End If
            Next nIndex
            For Each oStop As CStopBase In aoStops
                ' Each stop starts from the current exit bar. Its exit replaces the current one
                ' when it falls strictly between the entry and that bar, or when it lands on an
                ' end-of-range exit with an exit code of its own. The earliest stop wins, and
                ' among stops on the same bar the first one wins. With entry on 100, a reversal on
                ' 130 and a stop on 120, the order exits on 120 with the stop's code. A stop on
                ' 130 leaves the reversal in place.
                tExit = New INSStops.TypeExitInfo With {.nExitBar = nExitRec}
                oStop.CalculateExit(bLong, oDP, goIndiLib, nRec, afClose(nRec), False, anLongScore, anShortScore, tExit)
                If tExit.nExitBar > nRec AndAlso tExit.nExitBar < nExitRec OrElse (tExit.nExitBar = nExitRec AndAlso nExitCode = SIG_EXIT_ENDOFDATA AndAlso tExit.nSigExit <> 0) Then
                    nExitRec = tExit.nExitBar
                    nExitCode = tExit.nSigExit
                    ' The profit level is used when it is nonzero, otherwise the loss level. A
                    ' level of 0 means the exit is taken at market below.
                    fExitLevel = If(tExit.fCurrentProfitLevel <> 0, tExit.fCurrentProfitLevel, tExit.fCurrentLossLevel)
                End If
            Next oStop

            oOrder = New COrderStrategy
            oOrder.bLong = bLong
            oOrder.sSource = msUniqueID
            oOrder.bMechanical = bMechanicalExits
            oOrder.nSigEntryRec = nRec
            oOrder.nEntryRec = nRec
            oOrder.fEntryValue = afClose(nRec)
            oOrder.nEntryExecution = SIG_ORDER_MARKETONCLOSE
            ' The order's score is the entry bar's score in its own direction, or 0 when that
            ' score array is missing or too short.
            oOrder.nADV = If(bLong, ScoreAt(anLongScore, nRec), ScoreAt(anShortScore, nRec))
            oOrder.nSigExitRec = nExitRec
            oOrder.nExitRec = nExitRec
            ' A stop level gives a stop-market exit at that level. Otherwise, next-open execution
            ' is used when the exit is not end of data and a next bar exists. With an exit on 200
            ' and NumRec = 201, bar 201 does not exist, so the close of bar 200 is used.
            If fExitLevel <> 0 Then
                oOrder.fExitValue = fExitLevel
                oOrder.nExitExecution = SIG_ORDER_STOPMARKET
            ElseIf mnExitExecution = enumExitExecution.eExitOnNextOpen AndAlso nExitCode <> SIG_EXIT_ENDOFDATA AndAlso nExitRec + 1 < oDP.NumRec Then
                oOrder.nExitRec = nExitRec + 1
                oOrder.fExitValue = oDP.Open(nExitRec + 1)
                oOrder.nExitExecution = SIG_ORDER_MARKETONOPEN
            Else
                oOrder.fExitValue = afClose(nExitRec)
                oOrder.nExitExecution = SIG_ORDER_MARKETONCLOSE
            End If
            ' With no stops, ReDim to -1 gives empty arrays. Each stop's level is computed from
            ' the entry value over bars nRec to nExitRec.
            If nExitCode = SIG_EXIT_ENDOFDATA Then
                ' Still open: the stops' levels at the last bar.
                ReDim oOrder.asStops(aoStops.Count - 1), oOrder.afStopLevels(aoStops.Count - 1), oOrder.abStopActive(aoStops.Count - 1)
                For nIndex As Integer = 0 To aoStops.Count - 1
                    oOrder.asStops(nIndex) = aoStops(nIndex).ShortNameParam
                    aoStops(nIndex).CalculateParam(oOrder.fEntryValue, oOrder.afStopLevels(nIndex), oDP, goIndiLib, nRec, nExitRec, bLong)
                    oOrder.abStopActive(nIndex) = aoStops(nIndex).Active
                Next nIndex
            End If
            ' The profit is calculated only after every entry and exit field has been set, since
            ' it is computed from the order.
            tProfit.Calculate(anTBO, nNumBarsPerYear, oDP.ProfitData, tCommissions, oOrder)
            colOrders.Add(oOrder)

            ' Clearing the bars inside the trade keeps their signals from opening further orders,
            ' and removes them from the vote line that Analyze writes back.
            anSig(nRec) = anSig(nRec) Or If(bLong, SIG_ORDER_ENTER_LONG, SIG_ORDER_ENTER_SHORT)
            For nIndex As Integer = nRec + 1 To nExitRec - 1
                anSig(nIndex) = 0
            Next nIndex
            If nExitCode <> SIG_EXIT_ENDOFDATA Then
                ' A stop or exit-signal exit clears the direction bits on its bar, so no new order
                ' starts there. A reversing exit keeps the opposite bit, so the next pass enters
                ' the reverse order on that same bar. In every case the exit code and the
                ' exit-order flag are added.
                If nExitCode <> SIG_EXIT_REVERSING Then anSig(nExitRec) = anSig(nExitRec) And Not (SIG_LONG Or SIG_SHORT)
                anSig(nExitRec) = anSig(nExitRec) Or nExitCode Or If(bLong, SIG_ORDER_EXIT_LONG, SIG_ORDER_EXIT_SHORT)
            End If
            ' An order still open at the end of the range is always the last one.
            If bOneOrderOnly OrElse nExitCode = SIG_EXIT_ENDOFDATA Then Exit Do
            ' A reversing signal opens the next order on the bar that exits this one.
            nRec = If(nExitCode = SIG_EXIT_REVERSING, nExitRec, nExitRec + 1)
        Loop
        aoOrders = colOrders.ToArray()
        Return colOrders.Count
    End Function

    Private Shared Function ScoreAt(ByVal anScore() As Short, ByVal nRec As Integer) As Integer
        ' Returns 0 when there is no score array or nRec is past its end, so a missing score never
        ' throws.
        If anScore Is Nothing OrElse nRec >= anScore.Length Then Return 0
        Return anScore(nRec)
    End Function

    ''' <summary>The active stops of a stops table (Number, ProgID, Active) with their parameter values, set to oDP's symbol.</summary>
    Friend Shared Function CreateStops(ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal oDP As INSDP) As List(Of CStopBase)
        ' Rows with Active set to False create no stop. Each stop's parameter values are applied
        ' in ascending Parameter order, by their index, from the rows with the same Number.
        Dim aoStops As New List(Of CStopBase)
        Dim oStop As CStopBase
        If dtStops Is Nothing Then Return aoStops
        For Each oRow As DataRow In dtStops.Rows
            If CBool(oRow("Active")) Then
                oStop = CVotingEngineLib.CreateStopObject(CStr(oRow("ProgID")))
                For Each oParam As DataRow In dtParameters.Select("Number = " & CInt(oRow("Number")), "Parameter ASC")
                    oStop.ParameterValue(CInt(oParam("Parameter"))) = CSng(oParam("Value"))
                Next oParam
                oStop.SetSymbol(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                aoStops.Add(oStop)
            End If
        Next oRow
        Return aoStops
    End Function

    ''' <summary>Orders from the node's vote line through ApplyStops.</summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim anSig() As Integer = Nothing
        Dim anLongScore() As Short = Nothing
        Dim anShortScore() As Short = Nothing
        Dim aoOrders() As COrderStrategy = Nothing
        Dim nNumSig, nNumOrders As Integer
        Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
        ' The whole vote line from record 0 is read, but orders are made only for lStartRec to
        ' lStartRec+lNumRec-1. ApplyStops gets no exit signals and may open more than one order.
        nNumSig = oSignals.VotedSignalsRange(nPeriodicity, nCompression, 0, oDP.NumRec, anSig, anLongScore, anShortScore)
        If nNumSig <= 0 Or lNumRec <= 0 Then Exit Sub
        nNumOrders = ApplyStops(oDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, lStartRec, lStartRec + lNumRec - 1, False, bOptimize, MechanicalExits(), False)
        ' The vote line now carries the entry and exit marks, and the signals cleared inside
        ' trades.
        oSignals.SetVoteLineRange(nPeriodicity, nCompression, 0, nNumSig, anSig, anLongScore, anShortScore)
        oSignals.SetOrders(nPeriodicity, nCompression, nNumOrders, aoOrders)
    End Sub


    ''' <summary>The stops on the chart: each active stop draws the orders in view (entry to exit) as its trades.</summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
        Dim aoOrders() As COrderStrategy = Nothing
        Dim anSig() As Integer = Nothing
        Dim anLongScore() As Short = Nothing
        Dim anShortScore() As Short = Nothing
        Dim oTrades As New CSignals
        ' Only orders that overlap the view are drawn. For the view 100 to 149, an order from 90
        ' to 105 is drawn, but one from 150 to 160 is not.
        If oSignals Is Nothing OrElse oSignals.GetOrders(nPeriodicity, nCompression, aoOrders) = 0 Then Exit Sub
        oSignals.VotedSignalsRange(nPeriodicity, nCompression, 0, oDP.NumRec, anSig, anLongScore, anShortScore)
        For Each oOrder As COrderStrategy In aoOrders
            If oOrder.nExitRec < lStartRec OrElse oOrder.nEntryRec >= lStartRec + lNumRec Then Continue For
            oTrades.AddSignal(If(oOrder.bLong, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), oOrder.fEntryValue, oOrder.nEntryRec)
            oTrades.AddSignal(enuSignals.enuSignalsExit, oOrder.nExitRec)
        Next oOrder
        ' The stops are rebuilt from the tables on every plot, so only the active ones draw.
        For Each oStop As CStopBase In CreateStops(mdtStops, mdtParameters, oDP)
            oStop.Plot(oDP, oTrades, goIndiLib, oPlot, anLongScore, anShortScore)
        Next oStop
    End Sub

    Public Overrides Function Name() As String
        Return "Orders"
    End Function

    Public Overrides Function Description() As String
        Return TL("Orders")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Turns the voted signals into orders and exits them with stops.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>Adds a stop (its type's ProgID, whether it is active, its parameter values) to the block's stops.</summary>
    Friend Sub AddStop(ByVal oStop As CStopBase)
        If mdtStops Is Nothing Then NewStopTables()
        ' The new stop's Number is the current row count, which matches the 0 to Count-1 numbering
        ' that LoadIni gives.
        Dim nNumber As Integer = mdtStops.Rows.Count
        ' The type's full name is stored as the ProgID that CreateStopObject is later given.
        mdtStops.Rows.Add(nNumber, oStop.GetType().FullName, oStop.Active)
        For i As Integer = 0 To oStop.NumParameters - 1
            mdtParameters.Rows.Add(nNumber, i, oStop.ParameterValue(i))
        Next
    End Sub

    ''' <summary>
    ''' What a search (the Strategy Finder) may vary: the exits ("Exits": ReversingSignals, ExitExecution) and each stop
    ''' ("Stop 1", "Stop 2" ...: Active and the stop's own parameters by name).
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        ' Keys are compared without regard to case. The stops are named from 1, so row 0 is "Stop
        ' 1".
        Dim colItem As New SortedList(New CaseInsensitiveComparer)
        Dim oStop As CStopBase
        colItem.Add("ReversingSignals", enuFieldType.otBoolean)
        colItem.Add("ExitExecution", enuFieldType.Integer)
        colList("Exits") = colItem
        If mdtStops Is Nothing Then NewStopTables()
        For i As Integer = 0 To mdtStops.Rows.Count - 1
            oStop = CVotingEngineLib.CreateStopObject(CStr(mdtStops.Rows(i)("ProgID")))
            colItem = New SortedList(New CaseInsensitiveComparer)
            colItem.Add("Active", enuFieldType.otBoolean)
            For j As Integer = 0 To oStop.NumParameters - 1
                ' The indexer is used instead of Add, so a repeated parameter name replaces the
                ' earlier entry rather than throwing.
                colItem(oStop.ParameterName(j)) = enuFieldType.NumericField
            Next
            colList("Stop " & (i + 1)) = colItem
        Next
    End Sub

    ''' <summary>Takes the values of a list shaped as GetParameterList's; what it does not name stays.</summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim colItem As SortedList
        Dim oStop As CStopBase
        Dim aoRows() As DataRow
        Dim nNumber As Integer
        ' Keys missing from colList leave the current values. ExitExecution is cast to the enum
        ' with no range check.
        If colList.Contains("Exits") Then
            colItem = CType(colList("Exits"), SortedList)
            If colItem.Contains("ReversingSignals") Then mbReversingSignals = CBool(colItem("ReversingSignals"))
            If colItem.Contains("ExitExecution") Then mnExitExecution = CType(CInt(colItem("ExitExecution")), enumExitExecution)
        End If
        If mdtStops Is Nothing Then NewStopTables()
        For i As Integer = 0 To mdtStops.Rows.Count - 1
            If Not colList.Contains("Stop " & (i + 1)) Then Continue For
            colItem = CType(colList("Stop " & (i + 1)), SortedList)
            ' The row's Number, not its position i, is used to find its parameter rows.
            nNumber = CInt(mdtStops.Rows(i)("Number"))
            If colItem.Contains("Active") Then mdtStops.Rows(i)("Active") = CBool(colItem("Active"))
            oStop = CVotingEngineLib.CreateStopObject(CStr(mdtStops.Rows(i)("ProgID")))
            For j As Integer = 0 To oStop.NumParameters - 1
                If Not colItem.Contains(oStop.ParameterName(j)) Then Continue For
                aoRows = mdtParameters.Select("Number = " & nNumber & " AND Parameter = " & j)
                ' A value with no parameter row yet is added as a new row at index j.
                If aoRows.Length = 0 Then mdtParameters.Rows.Add(nNumber, j, CSng(colItem(oStop.ParameterName(j)))) Else aoRows(0)("Value") = CSng(colItem(oStop.ParameterName(j)))
            Next
        Next
        ' The block is marked changed even when the list named nothing it holds.
        mbDirty = True
    End Sub

    Protected Overrides Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        Dim i As Integer
        MyBase.LoadIni(oIni)
        ' The defaults are exit on close and reversing signals on.
        mnExitExecution = CType(oIni.LoadData("Exits", "ExitExecution", 0), enumExitExecution)
        mnOptimizeExitsBy = CType(oIni.LoadData("Exits", "OptimizeExitsBy", 0), enuCalculationType)
        mbReversingSignals = oIni.LoadData("Exits", "ReversingSignals", True)
        ' Fresh tables replace any stops already in memory, so loading never merges.
        NewStopTables()
        For i = 0 To oIni.LoadData("Stops", "Count", 0) - 1
            mdtStops.Rows.Add(i, oIni.LoadData("Stops", "ProgID_" & i, ""), oIni.LoadData("Stops", "Active_" & i, True))
            For Each sValue As String In oIni.LoadData("Stops", "Params_" & i, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' A value's Parameter index is the number of values already loaded for that stop,
                ' so "1.5;20" gives parameter 0 = 1.5 and parameter 1 = 20. Empty entries are
                ' dropped and shift the later indices down. The invariant culture matches the
                ' format that SaveIni writes.
                mdtParameters.Rows.Add(i, mdtParameters.Select("Number = " & i).Length, Single.Parse(sValue, Globalization.CultureInfo.InvariantCulture))
            Next
        Next
    End Sub

    ''' <summary>The stops (Number, ProgID, Active) and their parameter values (Number, Parameter, Value).</summary>
    Private Sub NewStopTables()
        mdtStops = New DataTable("Stops")
        mdtStops.Columns.Add("Number", GetType(Integer))
        mdtStops.Columns.Add("ProgID", GetType(String))
        mdtStops.Columns.Add("Active", GetType(Boolean))
        mdtParameters = New DataTable("Parameters")
        mdtParameters.Columns.Add("Number", GetType(Integer))
        mdtParameters.Columns.Add("Parameter", GetType(Integer))
        mdtParameters.Columns.Add("Value", GetType(Single))
    End Sub

    Protected Overrides Sub SaveIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.SaveIni(oIni)
        oIni.SaveData("Exits", "ExitExecution", CInt(mnExitExecution))
        oIni.SaveData("Exits", "OptimizeExitsBy", CInt(mnOptimizeExitsBy))
        oIni.SaveData("Exits", "ReversingSignals", mbReversingSignals)
        If mdtStops Is Nothing Then NewStopTables()
        oIni.SaveData("Stops", "Count", mdtStops.Rows.Count)
        For i As Integer = 0 To mdtStops.Rows.Count - 1
            oIni.SaveData("Stops", "ProgID_" & i, CStr(mdtStops.Rows(i)("ProgID")))
            oIni.SaveData("Stops", "Active_" & i, CBool(mdtStops.Rows(i)("Active")))
            ' The values are joined in Parameter order with the round-trip "R" format, so they
            ' reload exactly. Only the values are stored, so gaps close on reload: values at
            ' parameters 0 and 2 come back as 0 and 1.
            oIni.SaveData("Stops", "Params_" & i, String.Join(";", Array.ConvertAll(mdtParameters.Select("Number = " & CInt(mdtStops.Rows(i)("Number")), "Parameter ASC"), Function(r As DataRow) CSng(r("Value")).ToString("R", Globalization.CultureInfo.InvariantCulture))))
        Next
    End Sub

    ''' <summary>Edits the exits and the stops in ctlBlockStopsExits; on OK they are saved.</summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        ' The form has no Cancel button, so closing the window is what gives a result other than
        ' OK.
        Dim oForm As New System.Windows.Forms.Form
        Dim oCtl As New ctlBlockStopsExits
        Dim oOK As New System.Windows.Forms.Button With {.Text = TL("OK"), .DialogResult = System.Windows.Forms.DialogResult.OK, .Dock = System.Windows.Forms.DockStyle.Bottom}
        Dim bOK As Boolean
        If mdtStops Is Nothing Then NewStopTables()
        oForm.Text = Description()
        oCtl.Dock = System.Windows.Forms.DockStyle.Fill
        oForm.Controls.Add(oCtl)
        oForm.Controls.Add(oOK)
        oForm.AcceptButton = oOK
        oForm.ClientSize = New System.Drawing.Size(oCtl.Width, oCtl.Height + oOK.Height)
        ' The control is handed the block's own stop tables and the Strategy Finder delegate along
        ' with the exit settings.
        oCtl.Initialize(mnExitExecution, mnOptimizeExitsBy, mdtStops, mdtParameters, False, False, delAddParam)
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        If bOK Then
            oCtl.GetValues(mnExitExecution, mnOptimizeExitsBy)
            ' A change in the control marks the block dirty, but the save below is forced with
            ' bReSave in any case.
            mbDirty = mbDirty Or oCtl.DataChanged
            SaveSettings(sPath, True)
        End If
        ' The form is disposed on both paths, since it is not inside a Using block.
        oForm.Dispose()
        Return bOK
    End Function


End Class
