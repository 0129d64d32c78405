' Builds the advisor text for one bar from the voted-signal orders, and moves an order's entry
' forward to the current bar. It hands plotting and current-stop queries to the strategy block
' whose unique ID matches each order's sSource. It also keeps the timeframe collection
' mcolPeriods, keyed by CPeriod. It passes VBA script deletions to the vote, ranking and strategy
' blocks, saving any that become dirty. Most members run inside a Try whose filter decides which
' exceptions are logged through modOTError.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTReportingEngine2008
Imports OTUtility2008
Imports OTUtility2008.modProfit
Imports OTUtility2008.modSignals


Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements IStrategyManager

#Region "Member Variables"

#End Region

    ''' <summary>
    ''' Moves an order's signaled and actual entry forward to nCrtRec, carrying its signal bits in
    ''' anSig along with it. Returns False, leaving everything unchanged, when the entry lies at or
    ''' before nLastExitRec. Example: nLastExitRec=3, nSigEntryRec=5, nEntryRec=6, nCrtRec=8. The
    ''' bits at 5 and 6 are merged into slot 8 and their old slots are zeroed. Both entry records
    ''' become 8, and the entry price becomes the close of bar 8.
    ''' </summary>
    Private Function AdjustOrder(ByRef oOrder As COrderStrategy, ByVal oDP As CNSDPBase, ByVal anSig As Integer(), ByVal nCrtRec As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal nLastExitRec As Integer) As Boolean
        Dim nValue As Integer
        Dim tProfit As TypeProfit

        ' Check whether the context should be changed
        If oOrder.nEntryRec <= nLastExitRec Then Return False

        ' The signaled entry is already at or past the current bar, so there is nothing to move.
        If oOrder.nSigEntryRec >= nCrtRec Then
            Return True
        End If

        ' Correct the signal record
        nValue = anSig(nCrtRec)

        ' The bits first stored at nCrtRec are kept in nValue. They are merged back below only
        ' when the actual entry already sits on the current bar.
        anSig(nCrtRec) = anSig(oOrder.nSigEntryRec)
        anSig(oOrder.nSigEntryRec) = 0

        oOrder.nSigEntryRec = nCrtRec

        ' The actual entry is earlier than the current bar, so it is moved too. The price,
        ' exchange rate, margin, profit and trade plan are then rebuilt for the new bar.
        If oOrder.nEntryRec < nCrtRec Then

            ' ORs the entry bits into the current slot, so the signal flags and the entry flags
            ' end up on the same bar.
            anSig(nCrtRec) = anSig(nCrtRec) Or anSig(oOrder.nEntryRec)
            anSig(oOrder.nEntryRec) = 0

            oOrder.nEntryRec = nCrtRec

            oOrder.fEntryValue = oDP.Close(oOrder.nEntryRec)

            ' Passes the same record and price as both entry and exit. Here the call serves only
            ' to refresh the ExchangeRate and Margin read on the next lines.
            oProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryValue, oOrder.nEntryRec, oOrder.fEntryValue)

            oOrder.fEntryExchangeRate = oProfitData.ExchangeRate
            oOrder.fMargin = oProfitData.Margin

            ' Recalculate the profit
            With CType(oDP, IOTDP)
                ' Profit is recalculated only when both the entry value and the exit value are
                ' non-zero.
                If oOrder.fEntryValue <> 0 And oOrder.fExitValue <> 0 Then tProfit.Calculate(.ArrTBO, .TradePeriodPC.NumBarsPerYear, oProfitData, tCommissions, oOrder)

                If Not oOrder.aoOrderTradePlan Is Nothing Then
                    For nIndex As Integer = 0 To oOrder.aoOrderTradePlan.Length - 1
                        ' Trade-plan steps whose TBO falls before the current bar's TBO are moved
                        ' up to the current bar's TBO, date and close. Steps already at or after
                        ' it are left as they are.
                        If oOrder.aoOrderTradePlan(nIndex).nTBO < .TBO(nCrtRec) Then
                            oOrder.aoOrderTradePlan(nIndex).nTBO = .TBO(nCrtRec)
                            oOrder.aoOrderTradePlan(nIndex).dDate = .Date(nCrtRec)
                            oOrder.aoOrderTradePlan(nIndex).fPrice = .Close(nCrtRec)
                        End If
                    Next
                End If
            End With

        ElseIf oOrder.nEntryRec = nCrtRec Then
            ' The entry was already on this bar, so the original bits overwritten by the signal
            ' move are restored.
            anSig(nCrtRec) = anSig(nCrtRec) Or nValue
        End If

        ' True when the later of the actual and signaled exit is not before the earlier of the two
        ' entries. Example: exit records 0 and 0 against entries at 8 give 0 >= 8, which is False.
        Return Math.Max(oOrder.nExitRec, oOrder.nSigExitRec) >= Math.Min(oOrder.nEntryRec, oOrder.nSigEntryRec)

    End Function

    ''' <summary>
    ''' Scans the voted orders for bar lRec and builds two parallel text columns, labels and values,
    ''' for an entry section and an exit section. It shows them in a modal frmVotingAdvisor when
    ''' bShowForm is set. Returns the nADV of the last order whose span covers lRec, or 0 when there
    ''' are no orders.
    ''' </summary>
    Public Shared Function DoAdvisor(ByVal oDP As CNSDPBase, ByVal oSignals As INSVotingSignals, _
            ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
            ByVal lRec As Integer, ByVal bShowForm As Boolean) As Integer

        Dim sMessage As String = String.Empty

        Try
            Dim sEntryAdvice As String = Nothing, sExitAdvice As String = Nothing
            Dim sDateFormat As String = "ddd MMM d, yyyy"                   ' Default the date format to include the day of the week
            Dim sEntry As String = "", sExit As String = ""
            Dim sEntryExtension As String = Nothing, sExitExtension As String = Nothing
            Dim sDisplayMessage As String = Nothing, sDisplayExtension As String = Nothing
            Dim nEntrySig As Integer, anSignals As Integer(), lSignals As Integer(), anSigSources As Short()
            Dim aoOrders As COrderStrategy()
            Dim aoFmtOrders As COrderStrategy()
            Dim sEntrySource As String(), fRatio As Single
            Dim nNumEntrySignals As Integer
            Dim nNumOrders As Integer
            Dim nADV As Short
            Dim sCurrencySymbol As String
            Dim sWindowCaption As String
            Dim lSigSign As enuSigSign
            Dim lExitState As Long
            Dim oFmtOrder As COrderStrategy, oDspOrder As COrderStrategy

            ' Get the type of signal source for the voted signals
            nEntrySig = oSignals.VotedSignalsSource(nPeriodicity, nCompression, sEntrySource)

            ' Stays 0 unless some order is open on lRec.
            nADV = 0

            ' Get the orders from the voted signals
            nNumOrders = oSignals.GetOrders(nPeriodicity, nCompression, aoOrders)

            ' With no orders there is no advice and no form.
            If nNumOrders <= 0 Then Return 0

            ' Get the voted signal information
            nNumEntrySignals = oSignals.VotedSignals(nPeriodicity, nCompression, lSignals, anSignals, anSigSources, anSigSources)

            ' Copy the orders to the formatted orders array
            ReDim aoFmtOrders(aoOrders.GetLength(0) - 1)
            aoOrders.CopyTo(aoFmtOrders, 0)

            ' Get the currency symbol
            If oSignals.SymbolType = enuSymbolType.ForexType Or oSignals.SymbolType = enuSymbolType.CurrencyType Then
                ' Prices get a currency prefix only for forex and currency symbols. Every other
                ' symbol type shows bare numbers.
                sCurrencySymbol = CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
            Else
                sCurrencySymbol = ""
            End If

            ' Add the orders from the exit signals
            ' Cannot add them here as the orders do not have the exit strategy attached
            ' to them, only the entry strategy

            ' Check if the orders have an active then get the first such active
            ' Check all the signals for entry matches
            For nIndex As Integer = 0 To nNumOrders - 1
                With aoFmtOrders(nIndex)
                    ' An exit record of 0 counts as still open. Later matches overwrite earlier
                    ' ones, so the last covering order wins. Example: orders spanning 10..20 and
                    ' 18..0 with lRec=19 take nADV from the second order.
                    If .nSigEntryRec <= lRec And (lRec <= .nExitRec Or .nExitRec = 0) Then nADV = .nADV

                    ' Is it a signal record (current bar?)
                    If .nSigEntryRec = lRec Or .nEntryRec = lRec Then
                        ' The last order whose signaled or actual entry equals lRec becomes the
                        ' entry order.
                        oFmtOrder = aoFmtOrders(nIndex)

                        ' Base the strategy name based on the sign type and index
                        If nEntrySig = 0 Then
                            ' When VotedSignalsSource returned 0, the strategy name is the signals
                            ' object's UniqueId. Otherwise it is the source name of the voted
                            ' signal recorded at lRec.
                            sEntry = oSignals.UniqueId
                        Else
                            For nSignal As Integer = 0 To nNumEntrySignals - 1
                                If CInt(anSignals.GetValue(nSignal)) = lRec Then
                                    sEntry = CStr(sEntrySource.GetValue(nSignal))
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' Is it a exit record for which orders exist?
                    If .nSigExitRec = lRec Or .nExitRec = lRec Then
                        ' An exit is reported only when a voted signal exists at lRec. The index
                        ' of that signal also starts the backward search for the stop state.
                        For nSignal As Integer = 0 To nNumEntrySignals - 1
                            If CInt(anSignals.GetValue(nSignal)) = lRec Then

                                ' Base the strategy name based on the sign type and index
                                If nEntrySig = 0 Then
                                    sExit = oSignals.UniqueId
                                Else
                                    sExit = CStr(sEntrySource.GetValue(nSignal))
                                End If

                                oDspOrder = aoFmtOrders(nIndex)

                                'Find out the stop name
                                lExitState = 0
                                ' Walks backward from the matched signal to the nearest record
                                ' whose state shares any bit with the 496 mask. The search ends
                                ' when such a state is found or the index reaches 0. If none is
                                ' found, lExitState stays 0.
                                Dim nRecord As Integer = nSignal
                                Do
                                    If (CLng(lSignals.GetValue(nRecord)) And 496) <> 0 Then
                                        lExitState = CLng(lSignals.GetValue(nRecord))
                                    End If
                                    nRecord = nRecord - 1
                                Loop While nRecord > 0 And lExitState = 0

                                ' Only the first voted signal at lRec is used.
                                Exit For

                            End If
                        Next
                    End If
                End With
            Next

            ' Set the timeframe display info
            If nPeriodicity = enuPeriodicity.Intraday Or nPeriodicity = enuPeriodicity.DailyIntraday Then
                ' Intraday timeframes also show the time of day in every date on the form.
                sDateFormat = sDateFormat & " h:mm tt"
            End If

            ' sEntryAdvice holds the labels and sEntryExtension holds the values, one line each.
            ' Every label appended must be paired with one value line, or the two columns drift
            ' apart. The value column opens with a blank line to face the header line.
            If sEntry <> "" Then

                ' The side of the entry order also sets lSigSign, which is passed to the form.
                If oFmtOrder.bLong Then
                    lSigSign = enuSigSign.Positive
                    sEntryAdvice = "LONG SIGNAL: " & vbCrLf
                    sEntryExtension = vbCrLf
                Else
                    lSigSign = enuSigSign.Negative
                    sEntryAdvice = "SHORT SIGNAL: " & vbCrLf
                    sEntryExtension = vbCrLf
                End If

                sEntryAdvice &= "Strategy:" & vbCrLf
                sEntryExtension &= sEntry & vbCrLf


                ' The signaled date is listed only when it differs from the actual entry bar.
                If oFmtOrder.nSigEntryRec <> oFmtOrder.nEntryRec Then
                    sEntryAdvice &= "Signaled Entry Date:" & vbCrLf
                    sEntryExtension &= Format(oDP.Date(oFmtOrder.nSigEntryRec), sDateFormat) & vbCrLf
                End If

                ' Add the entry info only if there was no exit
                If oFmtOrder.nExitRec >= oFmtOrder.nEntryRec Then

                    sEntryAdvice &= "Entry Price:" & vbCrLf
                    sEntryExtension &= sCurrencySymbol & oFmtOrder.fEntryValue & vbCrLf

                    sEntryAdvice &= "Entry Date:" & vbCrLf
                    sEntryExtension &= Format(oDP.Date(oFmtOrder.nEntryRec), sDateFormat) & vbCrLf

                End If

            End If

            ' The exit section describes oDspOrder. lSigSign is set only in the entry section, so
            ' an exit-only form receives its default value.
            If sExit <> "" Then

                If oDspOrder.bLong Then
                    sExitAdvice = "LONG SIGNAL: " & vbCrLf
                    sExitExtension = vbCrLf
                Else
                    sExitAdvice = "SHORT SIGNAL: " & vbCrLf
                    sExitExtension = vbCrLf
                End If

                sExitAdvice &= "Strategy:" & vbCrLf
                sExitExtension &= sExit & vbCrLf

                If oDspOrder.nSigEntryRec <> oDspOrder.nEntryRec Then
                    sExitAdvice &= "Signaled Entry Date:" & vbCrLf
                    sExitExtension &= Format(oDP.Date(oDspOrder.nSigEntryRec), sDateFormat) & vbCrLf
                End If

                sExitAdvice &= "Entry Price:" & vbCrLf
                sExitExtension &= sCurrencySymbol & oDspOrder.fEntryValue & vbCrLf

                sExitAdvice &= "Entry Date:" & vbCrLf
                sExitExtension &= Format(oDP.Date(oDspOrder.nEntryRec), sDateFormat) & vbCrLf

                ' When every bit of the 496 mask is set, the order is shown as still trading. Any
                ' other state, including 0, is shown with a stop name from SigExitName, plus the
                ' exit price and exit date.
                If (lExitState And 496) = 496 Then
                    sExitAdvice &= "Status:" & vbCrLf
                    sExitExtension &= "Currently trading." & vbCrLf
                Else
                    sExitAdvice &= "Stop Name:" & vbCrLf
                    sExitExtension &= Trim(SigExitName(lExitState)) & " Stop" & vbCrLf

                    sExitAdvice &= "Exit Price:" & vbCrLf
                    sExitExtension &= sCurrencySymbol & oDspOrder.fExitValue & vbCrLf

                    sExitAdvice &= "Exit Date:" & vbCrLf
                    sExitExtension &= Format(oDP.Date(oDspOrder.nExitRec), sDateFormat) & vbCrLf
                End If

                ' In the still-trading case the gain or loss label becomes "Current Gain:" or
                ' "Current Loss:".
                If (lExitState And 496) = 496 Then
                    sExitAdvice = sExitAdvice & "Current "

                End If

                ' The label comes from the sign of the unweighted percent without costs, and its
                ' absolute value is shown. The second call, with costs, is shown signed. Example:
                ' -0.034 gives "Loss:" and "3.40% (".
                fRatio = COrders.CalculateProfitPercentUnWeighted(oDspOrder, oDP.ProfitData.SymbolType, oDP.ProfitData.PriceFactor, oDspOrder.fMargin, False)
                sExitAdvice = sExitAdvice & CStr(IIf(fRatio >= 0, "Gain:", "Loss:")) & vbCrLf
                sExitExtension &= Format(Math.Abs(fRatio), "0.00%") & " ("

                fRatio = COrders.CalculateProfitPercentUnWeighted(oDspOrder, oDP.ProfitData.SymbolType, oDP.ProfitData.PriceFactor, oDspOrder.fMargin, True)
                sExitExtension &= Format(fRatio, "0.00%") & " with commission and slippage)" & vbCrLf

                ' The weighted lines are added only when LargestInvestment returns different
                ' results for its two flag values on this trade plan.
                If COrders.LargestInvestment(oDspOrder.aoOrderTradePlan, True) <> COrders.LargestInvestment(oDspOrder.aoOrderTradePlan, False) Then

                    fRatio = COrders.CalculateProfitPercent(oDspOrder, oDP.ProfitData.SymbolType, oDP.ProfitData.PriceFactor, oDspOrder.fMargin, False)
                    sExitAdvice = sExitAdvice & CStr(IIf(fRatio >= 0, "Gain (weighted):", "Loss (weighted):"))
                    sExitExtension &= Format(Math.Abs(fRatio), "0.00%") & " ("

                    fRatio = COrders.CalculateProfitPercent(oDspOrder, oDP.ProfitData.SymbolType, oDP.ProfitData.PriceFactor, oDspOrder.fMargin, True)
                    sExitExtension &= Format(fRatio, "0.00%") & " with commission and slippage)"

                End If


            End If

            ' Form the dispay message
            If (sEntry <> "" Or sExit <> "") And bShowForm Then

                ' When both sections exist, three line breaks separate them in both columns, so
                ' labels and values stay aligned.
                If sEntry <> "" And sExit <> "" Then
                    sDisplayMessage = sEntryAdvice & vbCrLf & vbCrLf & vbCrLf & sExitAdvice
                    sDisplayExtension = sEntryExtension & vbCrLf & vbCrLf & vbCrLf & sExitExtension
                ElseIf sEntry <> "" And sExit = "" Then
                    sDisplayMessage = sEntryAdvice
                    sDisplayExtension = sEntryExtension
                ElseIf sEntry = "" And sExit <> "" Then
                    sDisplayMessage = sExitAdvice
                    sDisplayExtension = sExitExtension
                End If

                ' The caption uses the same date format as the body, so intraday bars include the
                ' time.
                sWindowCaption = "Advisor for " & Format(oDP.Date(lRec), sDateFormat)

                Dim frm As New frmVotingAdvisor(sWindowCaption, sDisplayMessage, sDisplayExtension, lSigSign, nADV, oFmtOrder, oDspOrder, oDP, sCurrencySymbol)
                ' ShowDialog blocks until the user closes the form, and only then is nADV
                ' returned.
                frm.ShowDialog()

            End If

            Return nADV

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            ' Only exceptions accepted by FilterNativeException are caught and logged, with the
            ' native info appended to the stack. The function then ends with Integer's default 0.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Function

    ''' <summary>
    ''' Plots each voted order through the strategy block named by its sSource. The range runs from
    ''' the signaled entry through the exit, inclusive. Example: nSigEntryRec=40 and nExitRec=55
    ''' plot from 40 for 16 records. Orders whose source matches no strategy are skipped.
    ''' </summary>
    Private Sub PlotOrders(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)

        Dim aoOrders() As COrderStrategy
        Dim nNumOrders As Integer
        Dim oStrategy As CStrategyBlockBase

        nNumOrders = oSignals.GetOrders(nPeriodicity, nCompression, aoOrders)

        If nNumOrders = 0 Then Exit Sub

        For nIndex As Integer = 0 To nNumOrders - 1

            oStrategy = GetStrategyByUniqueId(aoOrders(nIndex).sSource)

            If Not oStrategy Is Nothing Then
                oStrategy.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, aoOrders(nIndex).nSigEntryRec, aoOrders(nIndex).nExitRec - aoOrders(nIndex).nSigEntryRec + 1, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Fetches current stops only for the last order in the array, and only when that order runs to
    ''' the final record. The producing strategy is given its own signals, taken from the voting
    ''' signals by its UniqueID.
    ''' </summary>
    Private Sub GetActiveStops(ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)

        Dim aoOrders() As COrderStrategy
        Dim nNumOrders As Integer

        Dim oStrategy As CStrategyBlockBase
        Dim oStrategySignals As CVotingSignalsBase
        Dim oOrder As COrderStrategy

        nNumOrders = oSignals.GetOrders(oDP.Periodicity, oDP.Compression, aoOrders)

        If nNumOrders = 0 Then Exit Sub

        ' The last array element is the only order examined.
        oOrder = aoOrders(aoOrders.Length - 1)

        ' Continue only if the last order extends to the last records
        If oOrder.nExitRec <> oDP.NumRec - 1 Then Exit Sub

        oStrategy = GetStrategyByUniqueId(oOrder.sSource)
        If Not oStrategy Is Nothing Then
            oStrategySignals = oSignals.GetSignals(oStrategy.UniqueID)
            oStrategy.GetCurrentStops(sUniqueID, oDP, oStrategySignals, oResult, oStopInfo)
        End If

    End Sub

    ''' <summary>
    ''' Returns the period at position nIndex in mcolPeriods. If a filtered exception is logged, the
    ''' result is Nothing.
    ''' </summary>
    Public ReadOnly Property Period(ByVal nIndex As Integer) As CPeriod Implements IStrategyManager.Period
        Get
            Dim sMessage As String = String.Empty

            Try
                Return mcolPeriods.GetByIndex(nIndex)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Looks up a freshly built CPeriod, so a match depends on CPeriod keys comparing equal by
    ''' periodicity and compression. Returns Nothing when the timeframe was never added.
    ''' </summary>
    Public ReadOnly Property Period(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CPeriod Implements IStrategyManager.Period
        Get
            Dim sMessage As String = String.Empty

            Try
                Dim oPeriod As CPeriod

                oPeriod = New CPeriod(nPeriodicity, nCompression)

                If mcolPeriods.ContainsKey(oPeriod) Then
                    Period = mcolPeriods.Item(oPeriod)
                Else
                    Period = Nothing
                End If

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same key probe as Period: True only for a periodicity and compression pair that was
    ''' added with AddPeriod.
    ''' </summary>
    Public Function IsTimeframeEnabled(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

        Dim sMessage As String = String.Empty

        Try
            IsTimeframeEnabled = mcolPeriods.ContainsKey(New CPeriod(nPeriodicity, nCompression))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills two parallel arrays, one element per period, in the collection's enumeration order,
    ''' growing them one slot at a time. With no periods, the caller's arrays are left untouched.
    ''' </summary>
    Public Sub PCArrays(ByRef anPeriods() As enuPeriodicity, ByRef anCompressions() As Short)
        Dim sMessage As String = String.Empty
        Dim nCount As Integer
        Dim oPeriod As CPeriod

        Try
            For Each oPeriod In mcolPeriods.Values
                ReDim Preserve anPeriods(nCount)
                ReDim Preserve anCompressions(nCount)
                anPeriods(nCount) = oPeriod.Periodicity
                anCompressions(nCount) = oPeriod.Compression
                nCount = nCount + 1
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub

    ''' <summary>
    ''' Empties mcolPeriods, so IsTimeframeEnabled is False for every timeframe until periods are
    ''' added again.
    ''' </summary>
    Public Sub ClearPeriods() Implements IStrategyManager.ClearPeriods
        Dim sMessage As String = String.Empty
        Try
            mcolPeriods.Clear()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' The period is stored as both key and value, so a lookup with an equal CPeriod returns this
    ''' stored instance.
    ''' </summary>
    Public Sub AddPeriod(ByVal oPeriod As CPeriod) Implements IStrategyManager.AddPeriod
        Dim sMessage As String = String.Empty
        Try
            mcolPeriods.Add(oPeriod, oPeriod)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try
    End Sub

    Public ReadOnly Property NumPeriods() As Integer Implements IStrategyManager.NumPeriods
        Get
            Dim sMessage As String = String.Empty
            Try
                Return mcolPeriods.Count
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hands back the matSymbols array itself. The count comes from mnNumSymbols, not from the
    ''' array length.
    ''' </summary>
    Public Function GetBlockSymbols(ByRef atSymbols() As tSymbol) As Integer
        Dim sMessage As String = String.Empty
        Try
            atSymbols = matSymbols
            Return mnNumSymbols
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Script notifications identify this block by its Name.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sMessage As String = String.Empty
            Try
                Return Name()
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Script notifications for this block are raised at project-level priority.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority
        Get
            Dim sMessage As String = String.Empty
            Try
                Return enumNotifyPriority.ProjectLevel
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Passes a deleted VBA script to the vote and ranking blocks and then to every strategy block,
    ''' saving whatever the change made dirty. Nothing happens without a profile path, because the
    ''' manager's settings are saved there.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String)
        Dim sMessage As String = String.Empty

        Try
            Dim bOwnDirty As Boolean
            Dim nIndex As Integer
            Dim oBlock As CStrategyBlockBase
            Dim sUniqueID As String

            If msProfilePath = Nothing OrElse msProfilePath.Length() = 0 Then Exit Sub

            ' The dirty flag is read first, so that only a change caused by this deletion triggers
            ' a save.
            bOwnDirty = Dirty()

            moVote.VBAScriptDeleted(nType, sProgID)

            moRanking.VBAScriptDeleted(nType, sProgID)

            ' Saves only on a clean-to-dirty change. Example: if the manager was already dirty
            ' before the call, nothing is saved here.
            If Not bOwnDirty And Dirty() Then SaveSettings(msProfilePath, False)

            For nIndex = 0 To mcolStrategies.Count - 1
                oBlock = mcolStrategies.GetByIndex(nIndex)
                oBlock.VBAScriptDeleted(nType, sProgID)

                ' Each strategy that became dirty is saved under its collection key, which serves
                ' as its unique ID.
                If oBlock.Dirty() Then
                    sUniqueID = mcolStrategies.GetKey(nIndex)
                    oBlock.SaveSettings(sUniqueID, False)
                End If
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub


End Class
