' Handles the settings and routing side of a strategy manager that holds CStrategyMain objects in
' mcolStrategies, keyed by path for edit and delete and looked up by unique ID for plotting, stops
' and vote clicks. Loading and saving go through a CIni store at msProfilePath: the ranking block
' (moRanking) and voting block (moVote) persist themselves first, then the manager's own General
' flags for reversing exits, reinforcing signals and the config date. Per-strategy calls such as
' time frames, parameters, plots, stops, edit, delete and vote clicks are forwarded to the
' matching strategy, or handled at manager level when no ID is given. Every public member wraps
' its body in a Try whose catch filter calls FilterNativeException and then logs through LogError
' without rethrowing, so a failure ends the call quietly and a Function returns its default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modMain
Imports OTUtility2008
Imports OTUtility2008.modUtility
Imports OTReportingEngine2008
Imports OTDataStoreAPI2008.modFunctions
Imports OTUtility2008.modSummary
Imports OTVotingEngineResource2008.modVotingEngineConstants
Imports OTStops2008.modStopConstants
Imports OTLanguage2008.modLanguageConstants
Imports OTIndicators2008.modIndicatorConstants
Imports OTVBA2008.modVBAConstants
Imports OTSystems2008.modSystemConstants
Imports OTVotingEngine2008.modTradeExecutionConstants
Imports AlbeTix.CStrategyBlockBase
Imports AlbeTix.CStrategyFindConstants
Imports AlbeTix.modVotingEngineConstants


Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase

    '*******************************************************************************'
    '                        PROTECTED VARIABLES                                    '
    '*******************************************************************************'

    '*******************************************************************************'
    '                              FUNCTIONS                                        '
    '*******************************************************************************'
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sError As String

        sError = ""

        Try

            ' Passes Nothing for both the DAO database and the OLE DB connection, so the
            ' six-argument overload opens and closes its own profile database.
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            ' sError is passed to the filter call and appended to the logged stack text under the
            ' native-exception heading; the same pattern closes every method here.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the results manager, then loads the ranking block, the voting block and the
    ''' manager's General flags from one profile database, in that order. When oDB is supplied, it
    ''' stays open for the caller.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim oIni As CIni
        Dim oStratCol As CIni
        Dim nStrats As Integer
        Dim sSection As String, sKey As String, sUniqueID As String, sStrategyFile As String
        Dim oStrategy As CStrategyMain, oCurrent As Object
        Dim sError As String

        sError = ""

        Try
            ' Any earlier results manager is disposed before the new one is made, so each load
            ' starts with a fresh CResultsMgr for msUniqueID.
            If moResultsMgr IsNot Nothing Then
                moResultsMgr.Dispose()
                moResultsMgr = Nothing
            End If
            moResultsMgr = New OTDataStoreAPI2008.CResultsMgr(sResultsPath, msUniqueID) 'Results Manager for forecasts so they in DB.

            'Load DB
            Dim profDb As DAO.Database
            ' `Or` evaluates both tests, which is harmless here. If either the database or the
            ' connection is missing, a database is opened from msProfilePath; otherwise the
            ' caller's oDB is reused.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                profDb = goDBEngine.OpenDatabase(msProfilePath)
                oIni = New CIni(sProfilePath, msUniqueID, , profDb)
            Else
                profDb = oDB
                oIni = New CIni(msProfilePath, msUniqueID, , profDb)
            End If

            ' Runs before any value is read, so version handling on the store happens before the
            ' values below are loaded.
            CheckVersion(oIni)

            ' 1/1/1970 marks a missing key. On the first load the date is stamped with Now and
            ' saved, so every later load reads back that same stored date.
            mdSettingsDate = oIni.LoadData("General", "ConfigDate", #1/1/1970#) 'lets grab settings time from the strategy
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "ConfigDate", mdSettingsDate)
            End If

            ' Both blocks read from the same open profDb and connection, so this must happen
            ' before profDb is closed below.
            moRanking.LoadSettings(msProfilePath, sProfilePath, sResultsPath, sStrategyPassWord, profDb, oADOConn)
            moVote.LoadSettings(msProfilePath, msProfilePath, sResultsPath, sStrategyPassWord, profDb, oADOConn)

            ' Runs after moVote has loaded, so it overrides whatever reinforced-signal setting the
            ' vote block read from the profile.
            If goSecurity.OTXpress() Then
                moVote.IgnoreReinforcedSignals = True
            End If

            ' Both flags default to True when the keys are absent from the General section.
            mbExitOnReversingSignals = oIni.LoadData("General", "UseReversing", True)
            mbUseReinforcingSignals = oIni.LoadData("General", "UseReinforcing", True)
            oIni.Dispose() : oIni = Nothing
            ' The database is closed only when oDB was Nothing; a caller-supplied database is left
            ' open.
            If oDB Is Nothing Then profDb.Close() : profDb = Nothing

            ' Clears the major process text.
            goProcess.ProcessMajor = ""

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' sPath is not used; everything is written to msProfilePath. The blocks save first and the
    ''' manager's two General flags follow. The config date is not rewritten here.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim bForce As Boolean

        Dim oIni As CIni
        Dim nStrats As Integer
        Dim oStrategy As CStrategyMain, oCurrent As Object
        Dim sError As String

        sError = ""

        Try
            moRanking.SaveSettings(msProfilePath, bReSave)
            moVote.SaveSettings(msProfilePath, bReSave)
            ' Opened without a database argument, unlike LoadSettings, which passes an open DAO
            ' database.
            oIni = New CIni(msProfilePath, msUniqueID)
            oIni.SaveData("General", "UseReversing", mbExitOnReversingSignals)
            oIni.SaveData("General", "UseReinforcing", mbUseReinforcingSignals)
            oIni.Dispose()

            goProcess.ProcessMajor = ""
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates with no parameter delegate. If an exception is logged, the function returns its
    ''' default of False.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
        Dim sError As String

        sError = ""

        Try

            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Has two modes. A non-empty path edits that one strategy through its own EditSettingsEx. An
    ''' empty path shows the manager dialog for the ranking block, the voting block and the two
    ''' signal flags.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
        Dim bOK As Boolean

        Dim oStrategy As CStrategyMain
        Dim oSetDlg As frmStrategyManager

        Dim bExitOnReversingSignals As Boolean
        Dim bUseReinforcingSignals As Boolean

        Dim bChanged As Boolean
        Dim bRes As Boolean
        Dim sError As String

        sError = ""

        Try
            ' An unknown path throws. The exception is caught and logged, and the function returns
            ' False.
            If Len(sStrategyPath) > 0 Then
                If Not mcolStrategies.Contains(sStrategyPath) Then
                    Throw New Exception("EditSettings called with invalid strategy: " & sStrategyPath)
                End If
                oStrategy = CType(mcolStrategies.Item(sStrategyPath), CStrategyMain)
                EditSettingsEx = oStrategy.EditSettingsEx(sProfileName, sStrategyPath, delAddParam)
            Else
                ' Manager-level edit: the dialog's two block controls are handed to the blocks so
                ' each one fills its own section.
                oSetDlg = New OTVotingEngine2008.frmStrategyManager
                bChanged = False

                ' InitUI must run before ShowDialog so the controls show the current block values.
                moRanking.InitUI(oSetDlg.ctlBlockSystemRanking1, True, delAddParam)
                moVote.InitUI(oSetDlg.ctlBlockVoting1, True, True, False)

                oSetDlg.SetValues(mbExitOnReversingSignals, mbUseReinforcingSignals)
                ' On Cancel nothing is read back, saved or deleted, and the result is False.
                bOK = oSetDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK
                If bOK Then
                    ' The blocks pull their new values from the same controls they were given in
                    ' InitUI.
                    moRanking.GetValuesFromUI(oSetDlg.ctlBlockSystemRanking1)
                    moVote.GetValuesFromUI(oSetDlg.ctlBlockVoting1)

                    oSetDlg.GetValues(bExitOnReversingSignals, bUseReinforcingSignals)

                    ' Each flag counts as changed only if the dialog value differs from the stored
                    ' one. For example, unticking reversing when it was True sets bChanged.
                    If bExitOnReversingSignals <> mbExitOnReversingSignals Then
                        mbExitOnReversingSignals = bExitOnReversingSignals
                        bChanged = True
                    End If
                    If bUseReinforcingSignals <> mbUseReinforcingSignals Then
                        mbUseReinforcingSignals = bUseReinforcingSignals
                        bChanged = True
                    End If

                    ' Dirty, from the base class, also counts as a change, alongside the two flags
                    ' compared above.
                    bChanged = bChanged OrElse Dirty

                    'If changes made, delete orders, otherwise none
                    If bChanged Then
                        ' A change clears every order for this profile, so the orders can be
                        ' rebuilt under the new settings.
                        COrders.DeleteAllOrders(sProfileName, "")
                    End If

                    'whether changed or not, save settings, just in case
                    SaveSettings("", False)

                End If
                oSetDlg.Dispose()
                ' True only when the dialog was confirmed and something changed. OK with no change
                ' still saves but returns False.
                EditSettingsEx = bOK And bChanged
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Forwards deletion to the strategy stored under sPath. An unknown path throws and is logged,
    ''' and nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim oStrategy As CStrategyMain
        Dim sError As String

        sError = ""

        Try

            If Not mcolStrategies.Contains(sPath) Then
                Throw New Exception("DeleteSettings called with invalid strategy: " & sPath)
            End If

            'get current strategy
            oStrategy = CType(mcolStrategies.Item(sPath), CStrategyMain)

            oStrategy.DeleteSettings(sPath)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each strategy in turn, the order matters: it applies the shared time frames, then loads
    ''' that strategy's own ACS time frames by its UniqueID, enables them, and saves the result. The
    ''' same ByRef arrays are passed to every strategy.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim nACSChartType As Short
        Dim nACSCompression() As Short
        Dim nACSPeriodicity() As enuPeriodicity
        Dim bUseACSTimeFrames As Boolean
        Dim nACSNumTF As Integer
        Dim sError As String

        sError = ""

        Try

            For Each oStrat As CStrategyMain In mcolStrategies.Values
                oStrat.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
                nACSNumTF = LoadStrategyTimeFrames(oStrat.UniqueID, bUseACSTimeFrames, nACSPeriodicity, nACSCompression)
                EnableStrategyTimeframes(oStrat, bUseACSTimeFrames, nACSNumTF, nACSPeriodicity, nACSCompression)
                SaveStrategyTimeFrames(oStrat)
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Empties colList first, then adds one SortedList per strategy keyed by UniqueID. A duplicate
    ''' UniqueID makes SortedList.Add throw, which is logged and leaves colList only partly filled.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim colItem As SortedList
        Dim sError As String

        sError = ""

        Try

            colList.Clear()

            For Each oStrat As CStrategyMain In mcolStrategies.Values
                colItem = New SortedList
                oStrat.GetParameterList(colItem)
                colList.Add(oStrat.UniqueID, colItem)
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only strategies whose UniqueID is a key in colList are updated. Strategies with no entry
    ''' keep their parameters, and keys that match no strategy are ignored.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim colItem As SortedList
        Dim sError As String

        sError = ""

        Try

            For Each oStrat As CStrategyMain In mcolStrategies.Values
                If colList.Contains(oStrat.UniqueID) Then
                    colItem = CType(colList.Item(oStrat.UniqueID), SortedList)
                    oStrat.SetParameters(colItem)
                End If
            Next

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on trade plots; any other plot type draws nothing.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
        Dim oStrat As CStrategyBlockBase
        Dim sError As String

        sError = ""

        Try

            If oPlot.PlotType = enuPlotType.enuPlotTrades Then
                ' An empty ID plots the manager's combined orders. Otherwise only the named
                ' strategy plots, with an empty ID passed so it draws itself rather than routing
                ' again.
                If Len(sUniqueID) = 0 Then
                    PlotOrders(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
                Else
                    'Plot this strategy only
                    oStrat = GetStrategyByUniqueId(sUniqueID)
                    ' An unknown unique ID draws nothing.
                    If oStrat Is Nothing Then Exit Sub

                    oStrat.Plot("", sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
                End If
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' An empty ID reports the manager's active stops. Otherwise the named strategy reports its
    ''' own, again called with an empty ID.
    ''' </summary>
    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)
        Dim oStrat As CStrategyBlockBase
        Dim sError As String

        sError = ""

        Try

            ' OrElse keeps NumOrders from running when oSignals is Nothing. No orders at this
            ' periodicity and compression means there are no stops to report.
            If oSignals Is Nothing OrElse oSignals.NumOrders(oDP.Periodicity, oDP.Compression) = 0 Then Exit Sub

            If Len(sUniqueId) = 0 Then
                GetActiveStops(sUniqueId, oDP, oSignals, oResult, oStopInfo)
            Else
                oStrat = GetStrategyByUniqueId(sUniqueId)
                If oStrat Is Nothing Then Exit Sub

                oStrat.GetCurrentStops("", oDP, oSignals, oResult, oStopInfo)
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the orders for this periodicity and compression and fills the ByRef outputs with a
    ''' signal date, plus either a pending-entry stop or the exit details of an order closing on the
    ''' last bar.
    ''' </summary>
    Public Overrides Function CurrentOrderDetails(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean
        Dim aoOrders() As COrderStrategy
        Dim nOrder As Integer
        Dim nTotalOrders As Integer
        Dim nStop As Integer
        Dim aoClonedOrders() As COrderStrategy
        Dim bHaveClosestStop As Boolean
        Dim fClosestStop As Single
        Dim asSources() As String
        Dim nNumSources As Integer
        Dim sError As String

        sError = ""

        Try
            ' These early exits return False and leave every ByRef output as the caller passed it.
            If oDP Is Nothing Then Exit Function
            If oDP.NumRec <= 0 Then Exit Function
            If oSignals Is Nothing Then Exit Function

            ' 1/1/1970 is the "no date" value for the outputs. nAdvisor is not reset here.
            dSignalDate = #1/1/1970#
            dEntryDate = #1/1/1970#
            sClosestStop = ""
            fClosestStopLevel = 0.0F

            nNumSources = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asSources)

            ' No orders gives False after the outputs above have been reset.
            nTotalOrders = oSignals.GetOrders(nPeriodicity, nCompression, aoOrders)
            If nTotalOrders <= 0 Then
                CurrentOrderDetails = False
                Exit Function
            End If

            'CLONE ORDER
            ReDim aoClonedOrders(aoOrders.GetLength(0) - 1)
            ' The loop below reads only from aoClonedOrders, which Array.CopyTo fills from
            ' aoOrders.
            aoOrders.CopyTo(aoClonedOrders, 0)

            For nOrder = 0 To aoClonedOrders.Length - 1
                ' Only orders whose signal entry record is positive and before NumRec count. For
                ' example, with NumRec 100, records 1 to 99 qualify and 0 does not.
                If (aoClonedOrders(nOrder).nSigEntryRec > 0) And (oDP.NumRec > aoClonedOrders(nOrder).nSigEntryRec) Then
                    ' Each qualifying order overwrites dSignalDate, so it ends up holding the last
                    ' qualifying order reached before the loop exits.
                    dSignalDate = oDP.Date(aoClonedOrders(nOrder).nSigEntryRec)

                    ' A signal on the last bar with no entry value yet is a pending entry. Its
                    ' stop is reported as twice the ATR at that bar, below the open for longs and
                    ' above for shorts. For example, ATR 1.5 gives a level of 3.0.
                    If aoClonedOrders(nOrder).nSigEntryRec = oDP.NumRec - 1 And (aoClonedOrders(nOrder).fEntryValue = 0) Then
                        If aoClonedOrders(nOrder).bLong Then
                            sClosestStop = "Offset Below Open"
                            fClosestStopLevel = oDP.ATR(aoClonedOrders(nOrder).nSigEntryRec) * 2.0F
                        Else
                            sClosestStop = "Offset Above Open"
                            fClosestStopLevel = oDP.ATR(aoClonedOrders(nOrder).nSigEntryRec) * 2.0F
                        End If
                        Exit For


                    ElseIf (aoClonedOrders(nOrder).nExitRec = oDP.NumRec - 1) Then
                        dEntryDate = oDP.Date(aoClonedOrders(nOrder).nEntryRec)
                        nAdvisor = aoClonedOrders(nOrder).nADV

                        ' This is a bit test, so the branch is taken when the close-at-next-open
                        ' flag is set, whatever other execution flags are present.
                        If (aoClonedOrders(nOrder).nExitExecution And enuTradeExecutionType.enuTEPCloseAtNextOpen) = enuTradeExecutionType.enuTEPCloseAtNextOpen Then
                            If (Not aoClonedOrders(nOrder).asStops Is Nothing) AndAlso (aoClonedOrders(nOrder).asStops.Length > 0) Then
                                For nStop = 0 To aoClonedOrders(nOrder).asStops.Length - 1
                                    ' Only active stops with a level above zero are candidates.
                                    If (aoClonedOrders(nOrder).abStopActive(nStop)) And (aoClonedOrders(nOrder).afStopLevels(nStop) > 0) Then

                                        ' The first candidate seeds the running best; later ones
                                        ' replace it only if they are nearer.
                                        If Not bHaveClosestStop Then
                                            'find the closest stop and record it's data
                                            fClosestStop = aoClonedOrders(nOrder).afStopLevels(nStop)
                                            sClosestStop = aoClonedOrders(nOrder).asStops(nStop)
                                            fClosestStopLevel = aoClonedOrders(nOrder).afStopLevels(nStop)
                                            bHaveClosestStop = True
                                        Else
                                            'find the closest stop and record it's data
                                            If (aoClonedOrders(nOrder).bLong And aoClonedOrders(nOrder).afStopLevels(nStop) > fClosestStop) _
                                                Or (Not aoClonedOrders(nOrder).bLong And aoClonedOrders(nOrder).afStopLevels(nStop) < fClosestStop) Then

                                                fClosestStop = aoClonedOrders(nOrder).afStopLevels(nStop)
                                                sClosestStop = aoClonedOrders(nOrder).asStops(nStop)
                                                fClosestStopLevel = aoClonedOrders(nOrder).afStopLevels(nStop)
                                            End If
                                        End If
                                    End If
                                Next nStop
                            End If
                        Else
                            ' For other exit types, the condition of the last trade-plan entry
                            ' names the exit. "Unknown" is used when there is no plan, and the
                            ' level is the order's exit value.
                            If (Not aoClonedOrders(nOrder).aoOrderTradePlan Is Nothing) AndAlso (aoClonedOrders(nOrder).aoOrderTradePlan.Length > 0) Then
                                sClosestStop = aoClonedOrders(nOrder).aoOrderTradePlan(aoClonedOrders(nOrder).aoOrderTradePlan.Length - 1).sCondition
                            Else
                                sClosestStop = "Unknown"
                            End If
                            fClosestStopLevel = aoClonedOrders(nOrder).fExitValue
                        End If
                        Exit For
                    End If
                End If
            Next nOrder

            ' Returns True whenever orders exist, even if no order met the tests above; in that
            ' case the outputs keep their reset values.
            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

#Region "Vote and Track click"

    ''' <summary>
    ''' Routes a click on a vote line. An empty sBlockID means the manager's master line; otherwise
    ''' the click goes to the strategy named by sStrategyID, with the signals narrowed to that
    ''' block.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim oStrat As CStrategyBlockBase
        Dim sError As String

        sError = ""

        Try

            If oSignals Is Nothing Then Exit Sub

            If sBlockID = "" Then
                'CLICKED ON MASTER POB
                If nButton = 1 And nShift = 0 Then
                    DoAdvisor(oDP, oSignals, oSymbol, nPeriodicity, nCompression, lRec, True)
                Else
                    ' And binds tighter than Or, so this reads as (left with shift 1) or any right
                    ' click. Other combinations, such as the middle button, do nothing.
                    If nButton = 1 And nShift = 1 Or nButton = 2 Then
                        If sStrategyID = "" Then
                            MsgBox("The vote probe for multiple strategies is not yet implemented. Please click on the individual strategies vote line.", MsgBoxStyle.Information)
                        Else
                            oStrat = GetStrategyByUniqueId(sStrategyID)
                            ' The signals are narrowed to this strategy's subset before
                            ' forwarding, so the strategy sees only its own signals.
                            oSignals = oSignals.GetSignals(sStrategyID)
                            If oStrat Is Nothing Then Exit Sub
                            oStrat.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
                        End If
                    End If
                End If
            Else
                oStrat = GetStrategyByUniqueId(sStrategyID)
                ' For a block-line click, the signals are narrowed by the block ID, not the
                ' strategy ID.
                oSignals = oSignals.GetSignals(sBlockID)
                If oStrat Is Nothing Then Exit Sub
                oStrat.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
        Dim oStrat As CStrategyBlockBase, oTrackLines As Collection
        Dim sError As String

        sError = ""

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

#End Region

End Class
