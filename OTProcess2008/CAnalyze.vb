Imports AlbeTix
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports AlbeTix.modMain
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modDBUtils
Imports OTUtility2008.modSignals
Imports OTPatternEngine2008
Imports OTPatternEngine2008.modMain
Imports DordaZa.modMain
Imports OTToolbars2008.modMain
Imports System.Runtime.InteropServices
Imports dao
Imports System.IO

''' <summary>
''' Contains the analyzer.  The analyzer does the Backtest,
''' Architect, Compare, Simulation, and Tradetime all in one
''' integrated system.
''' </summary>
''' <remarks></remarks>
<ComClass("978A5F97-63DD-4996-8183-40F6A513F148", "18C099B5-3F6D-4be8-82FE-2EE9D9A67594")> _
Partial Public Class CAnalyze
    Implements IOTDataNotify, IAnalyze, IDisposable

    'Member Variables
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType

    Private mdMarketDate As DateTime
    Private mdBackTestDate As DateTime
    Private mdUpdatedBackTest As DateTime
    Private mdUpdatedSignals As DateTime
    Private mdUpdatedData As DateTime
    Private mdDateBTEnd As DateTime
    Private mbFullRun As Boolean

    Private moSymbol As INSSymbol = New CSymbol
    Private moData As IOTRTData
    ''' <summary>
    ''' Only the first mnPCCount entries are valid. The array can hold a spare slot.
    ''' </summary>
    Private matPCS() As TypePCRecord
    Private mnPCCount As Integer

    Private mcolNotify As New Collection
    Private mbBacktestOutOfDate As Boolean

    ''' <summary>
    ''' The smallest analyzed timeframe, found in Initialize. Analysis settings are always loaded
    ''' for it.
    ''' </summary>
    Private mnMinPeriodicity As enuPeriodicity
    Private mnMinCompression As Short

    ''' <summary>
    ''' Set while Initialize runs. A re-entrant call returns at once.
    ''' </summary>
    Private mbInitializing As Boolean
    Private mbDataInitialized As Boolean

#Region " Public Properties "

    ''' <summary>
    ''' Frees the analyzer and its references
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Destroy notifies clients and releases the data first. The collection is dropped
            ' afterwards, so no client can be added later.
            Destroy()
            mcolNotify = Nothing
            moSymbol = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public ReadOnly Property IAnalyze_Symbol() As String Implements IAnalyze.Symbol
        Get
            Try
                Return msSymbol
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property IAnalyze_Country() As String Implements IAnalyze.Country
        Get
            Try
                Return msCountry
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property IAnalyze_Exchange() As String Implements IAnalyze.Exchange
        Get
            Try
                Return msExchange
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property IAnalyze_SymbolType() As enuSymbolType Implements IAnalyze.SymbolType
        Get
            Try
                Return mnSymbolType
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Is the backtest out of date?  This means it
    ''' has to be ran again
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IAnalyze_BacktestOutOfDate() As Boolean Implements IAnalyze.BacktestOutOfDate
        Get
            Try

                IAnalyze_BacktestOutOfDate = mbBacktestOutOfDate

            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the signal, ADV, previous bar signal, Previous adv,
    ''' signal unmasked, previous bar signal unmasked and the strategy
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <param name="lSignalCurrent"></param>
    ''' <param name="nCurrentAdv"></param>
    ''' <param name="lSignalPreviousBar"></param>
    ''' <param name="nPreviousAdv"></param>
    ''' <param name="nSignalCurrentUnMasked"></param>
    ''' <param name="nSignalPreviousUnMasked"></param>
    ''' <param name="sStrategy"></param>
    ''' <remarks></remarks>
    Public Sub GetSignalInfo(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef lSignalCurrent As Integer, ByRef nCurrentAdv As Short, ByRef lSignalPreviousBar As Integer, ByRef nPreviousAdv As Short, ByRef nSignalCurrentUnMasked As Integer, ByRef nSignalPreviousUnMasked As Integer, ByRef sStrategy As String) Implements IAnalyze.GetSignalInfo

        Try
            Dim nIndex As Integer
            Dim oDP As INSDP
            Dim oSignals As INSVotingSignals
            Dim oVoteSignals As INSVotingSignals
            Dim tStats As TSTATS

            ' The two unmasked outputs are not cleared here. On an early exit they keep whatever
            ' the caller passed in.
            lSignalCurrent = 0
            lSignalPreviousBar = 0
            nCurrentAdv = 0
            nPreviousAdv = 0
            sStrategy = ""

            nIndex = PCRecord(nPeriodicity, nCompression, False)
            If nIndex < 0 Then Exit Sub

            oSignals = matPCS(nIndex).oSignals
            If oSignals Is Nothing Then Exit Sub

            'get current bar
            oVoteSignals = oSignals.GetSignals(goVote.BestStrategy)
            If oVoteSignals Is Nothing Then Exit Sub


            oVoteSignals.VotedStatistics(nPeriodicity, nCompression, tStats)

            sStrategy = tStats.sStrategy
            ' The name of a strategy that is not loaded is passed through CleanStrategyNameEx
            ' before it is returned.
            If goVote.StrategyLoaded(sStrategy) = False Then
                CUtility.CleanStrategyNameEx(sStrategy)
            End If

            ' A stored signal value of 8 is reported to callers as 0. The unmasked value follows
            ' the same rule.
            lSignalCurrent = CInt(IIf(tStats.sig = 8, 0, tStats.sig))
            nSignalCurrentUnMasked = CInt(IIf(tStats.sigUnMasked = 8, 0, tStats.sigUnMasked))
            nCurrentAdv = tStats.adv

            'get previous bar
            oDP = moData.DPObject(nPeriodicity, nCompression)
            ' The previous bar is the second-to-last record, so at least two records are needed.
            ' With fewer, the previous-bar outputs stay 0.
            If oDP.NumRec > 1 Then
                ' When the voted strategy is named "All Strategies" (any case), the previous bar's
                ' statistics are requested with that flag set.
                oVoteSignals.SignalStatistics(oDP, nPeriodicity, nCompression, oDP.Date(oDP.NumRec - 2), StrComp(sStrategy, "All Strategies", CompareMethod.Text) = 0, tStats)

                lSignalPreviousBar = CInt(IIf(tStats.sig = 8, 0, tStats.sig))
                nSignalPreviousUnMasked = CInt(IIf(tStats.sigUnMasked = 8, 0, tStats.sigUnMasked))
                nPreviousAdv = tStats.adv
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Return the current signal of the specified periodicity
    ''' and compression.
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IAnalyze_CurrentSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements IAnalyze.CurrentSignal

        Return CurrentSignal(nPeriodicity, nCompression)

    End Function

    ''' <summary>
    ''' Returns the name of the analysis object
    ''' </summary>
    ''' <value>Name of the analysis object</value>
    ''' <remarks></remarks>
    Private ReadOnly Property IOTDataNotify_Name() As String Implements IOTDataNotify.Name
        Get
            Return "CAnalysis: " & msSymbol
        End Get
    End Property

    ''' <summary>
    ''' This is not a chart type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Tick events are not handled here
    ''' </summary>
    ''' <param name="oData"></param>
    ''' <param name="bTrade"></param>
    ''' <param name="bLastTick"></param>
    ''' <remarks></remarks>
    Private Sub IOTDataNotify_NotifyTick(ByVal oData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick

    End Sub

    ''' <summary>
    ''' Notify the client that a new bar has been added
    ''' to the data.
    ''' </summary>
    ''' <param name="oData"></param>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <param name="nNumBars"></param>
    ''' <remarks></remarks>
    Private Sub IOTDataNotify_NotifyBars(ByVal oData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars

        Dim nIndex As Integer
        Dim nOffset As Integer
        Dim nRecs As Integer
        Dim oDP As COTDPBase

        'Find out if we already have this timeframe in our list
        '  or if we need to do a process
        nIndex = PCRecord(nPeriodicity, nCompression, False)
        ' Timeframes this analyzer does not track are ignored, and nothing is queued for them.
        If nIndex < 0 Then Exit Sub

        'Only look at offset if it's price data
        If nNumBars > 0 Then
            'Update the offsets.
            oDP = oData.DP(nPeriodicity, nCompression)
            If oDP IsNot Nothing Then
                nRecs = oDP.NumRec
                If nRecs > 0 Then
                    ' The offset points at the last bar before the new ones. Example: 100 records
                    ' with 2 new bars gives 100 - 2 - 1 = 97. When the new bars make up all the
                    ' data, the result is negative and the old offset is kept.
                    nOffset = nRecs - nNumBars - 1
                    If nOffset >= 0 Then
                        matPCS(nIndex).lOffset = nOffset
                    End If
                End If
            End If
        End If
        'Notify the clients of the analysis.
        goOTProcessCallback.QueueAnalysis(CType(Me, IAnalyze), nPeriodicity, nCompression)

    End Sub


    ''' <summary>
    ''' Notifiy the client that data has changed
    ''' </summary>
    ''' <param name="oData"></param>
    ''' <param name="nMessage"></param>
    '''	<param name="nPeriodicity"></param>
    '''	<param name="nCompression"></param>
    ''' <remarks></remarks>
    Private Sub IOTDataNotify_NotifyChange(ByVal oData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        'make sure the periodicity/compression exists before
        'doing anything
        If PCRecord(nPeriodicity, nCompression, False) >= 0 Or (nPeriodicity = 0 And nCompression = 0) Then
            OnNotifyChange(oData, nMessage, nPeriodicity, nCompression)
        End If
    End Sub


    ''' <summary>
    ''' Gets the symbol being analyzed
    ''' </summary>
    ''' <value>-symbol of the analysis object</value>
    ''' <remarks></remarks>
    Public Property Symbol() As String
        Get
            Try
                Return msSymbol
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
        Set(ByVal sSymbol As String)
            msSymbol = sSymbol
        End Set
    End Property

    ''' <summary>
    ''' Gets the country of the symbol/exchange
    ''' </summary>
    ''' <value>-country of the symbol/exchange</value>
    ''' <remarks></remarks>
    Public Property Country() As String
        Get
            Try
                Return msCountry
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
        Set(ByVal sCountry As String)
            msCountry = sCountry
        End Set
    End Property

    ''' <summary>
    ''' Gets the exchange that the symbol trades on
    ''' </summary>
    ''' <value>-exchange of the symbol</value>
    ''' <remarks></remarks>
    Public Property Exchange() As String
        Get
            Try
                Return msExchange
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
        Set(ByVal sExchange As String)
            msExchange = sExchange
        End Set
    End Property

    ''' <summary>
    ''' Gets the symboltype
    ''' </summary>
    ''' <value>-type of symbol</value>
    ''' <remarks></remarks>
    Public Property SymbolType() As enuSymbolType
        Get
            Try
                Return mnSymbolType
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
        Set(ByVal nSymbolType As enuSymbolType)
            mnSymbolType = nSymbolType
        End Set
    End Property

    ''' <summary>
    ''' Returns all the signals of this analysis object
    ''' </summary>
    ''' <param name="sStrategy">strategy to get</param>
    ''' <value></value>
    ''' <returns>the votes</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Signals(ByVal sStrategy As String) As SortedList Implements IAnalyze.Signals
        Get
            Return Nothing
        End Get
    End Property
#End Region

    Public ReadOnly Property SignalsPC(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSVotingSignals Implements IAnalyze.SignalsPC
        Get
            Try
                Dim nIndex As Integer

                'Find out if we already have this timeframe in our list
                '  or if we need to do a process
                nIndex = PCRecord(nPeriodicity, nCompression, False)
                If nIndex < 0 Then
                    Return Nothing
                End If

                ' An empty strategy name returns the combined signals of all strategies.
                If Len(sStrategy) = 0 Then
                    Return matPCS(nIndex).oSignals
                Else
                    If matPCS(nIndex).oSignals IsNot Nothing Then
                        Return matPCS(nIndex).oSignals.GetStrategySignals(sStrategy)
                    Else
                        Return Nothing
                    End If
                End If

            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the minimum periodicity analyzed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property MinPeriodicity() As enuPeriodicity Implements IAnalyze.MinPeriodicity
        Get
            Try
                Return mnMinPeriodicity
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the minimum compression analyzed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property MinCompression() As Short Implements IAnalyze.MinCompression
        Get
            Try
                Return mnMinCompression
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets the market date of the symbol
    ''' </summary>
    ''' <value>-market date of the analysis object</value>
    ''' <remarks></remarks>
    Public Property MarketDate() As DateTime

        Get
            Try
                Return mdMarketDate
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
        Set(ByVal dDate As DateTime)
            mdMarketDate = dDate
        End Set
    End Property

    ''' <summary>
    ''' Gets the end date of the last backtest
    ''' </summary>
    ''' <value>-date of last backtest</value>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property BacktestEndDate() As DateTime Implements IAnalyze.BacktestEndDate
        Get
            Try
                Return mdDateBTEnd
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets the start date of the forward test
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property ForwardTestStart(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As DateTime Implements IAnalyze.ForwardTestStart
        Get
            Try
                Dim nIndex As Integer
                'Find out if we already have this timeframe in our list
                '  or if we need to do a process
                nIndex = PCRecord(nPeriodicity, nCompression, False)
                If nIndex < 0 Then
                    ' A timeframe that is not tracked returns 1/1/1998, the default date used
                    ' across this class.
                    Return #1/1/1998#
                Else
                    Return matPCS(nIndex).dForwardTestStart
                End If
            Catch ex As Exception
                LogError(ex)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Gets the end date of the forward test
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property ForwardTestEnd(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As DateTime Implements IAnalyze.ForwardTestEnd
        Get
            Try
                Dim nIndex As Integer
                'Find out if we already have this timeframe in our list
                '  or if we need to do a process
                nIndex = PCRecord(nPeriodicity, nCompression, False)
                If nIndex < 0 Then
                    Return #1/1/1998#
                Else
                    Return matPCS(nIndex).dForwardTestEnd
                End If
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

#Region " Analysis Clients "

    ''' <summary>
    ''' Adds a client to notify
    ''' </summary>
    ''' <param name="oNotify">the client to add to the list</param>
    ''' <remarks></remarks>
    Public Sub AddReference(ByVal oNotify As IOTAnalyzeNotify) Implements IAnalyze.AddReference
        Try
            ' Collection allows duplicates. A client added twice is notified twice and needs two
            ' FreeReference calls.
            mcolNotify.Add(oNotify, , , Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the client in the list
    ''' </summary>
    ''' <param name="oNotify">the client to remove</param>
    ''' <remarks></remarks>
    Public Sub FreeReference(ByVal oNotify As IOTAnalyzeNotify) Implements IAnalyze.FreeReference
        Try
            Dim nCtr As Integer

            ' Collection indexes start at 1. The loop stops after the first removal because later
            ' indexes shift.
            For nCtr = 1 To mcolNotify.Count()
                If mcolNotify.Item(nCtr) Is oNotify Then
                    mcolNotify.Remove(nCtr)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of clients that the analysis
    ''' object contains
    ''' </summary>
    ''' <returns>number of clients</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReferenceCount() As Integer Implements IAnalyze.ReferenceCount
        Get
            Try
                Return mcolNotify.Count()
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get

    End Property

#End Region

#Region " Data Object "

    ''' <summary>
    ''' Makes sure the underlying data object exists
    ''' </summary>
    ''' <returns>True if data object exists</returns>
    ''' <remarks></remarks>
    Public Function DataObjectExists() As Boolean Implements IAnalyze.DataObjectExists
        Try
            DataObjectExists = (Not moData Is Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets and stores the reference to the rt data object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetDataObject() Implements IAnalyze.GetDataObject

        Try
            'Free the reference
            If moData IsNot Nothing Then
                goDataServer.FreeReference(moData, Me)
            End If

            'Get a reference to the data object
            moData = goDataServer.GetReference(msSymbol, msCountry, msExchange, mnSymbolType, Me)

            ' The market date comes from the daily trade period, not from the smallest analyzed
            ' timeframe.
            mdMarketDate = CProcessUtils.GetMarketDateTP(moData.TP(enuPeriodicity.Daily, 1))

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Frees the underlying data object
    ''' </summary>
    ''' <returns>True if data object exists</returns>
    ''' <remarks></remarks>
    Public Function ReleaseDataObject() As Boolean Implements IAnalyze.ReleaseDataObject
        Try
            ReleaseDataObject = False
            ' moData is cleared even when the server is gone. True is returned only when the
            ' reference was freed through the server.
            If (Not moData Is Nothing) And (Not goDataServer Is Nothing) Then
                goDataServer.FreeReference(moData, Me)
                ReleaseDataObject = True
            End If
            moData = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

#End Region

#Region " Backtest Out Of Date? "

    ''' <summary>
    ''' Is the backtest out of date?  This means it
    ''' has to be ran again
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BacktestOutOfDate() As Boolean
        Get
            Try
                Return mbBacktestOutOfDate
            Catch ex As Exception
                LogError(ex)
            End Try
        End Get
    End Property

    ' ---------------------------------------------------------------
    ' Determine if the backtest is out of date, by the following rules:
    '
    ' One, if the profile was changed since the last backtest, the
    ' backtest is out of date.
    '
    ' Two, if the end date of the last run is not the end date of the
    ' current settings, the backtest is out of date.
    ' ---------------------------------------------------------------
    Public Function NeedToTest() As Boolean

        Dim bTest As Boolean, bOutOfDate As Boolean
        Dim dBTLast As DateTime
        Dim tSettings As TypeAnalyzeSettings

        Try
            ' Without a data object nothing is checked. False is returned and the stored flag is
            ' left unchanged.
            If moData Is Nothing = False Then

                ' Rule one
                If goProfile.ChangedBackTest > mdUpdatedBackTest Then
                    bOutOfDate = True
                Else

                    goProfile.GetAnalyzeSettings(mnMinPeriodicity, mnMinCompression, tSettings)

                    dBTLast = goProfile.MakeBTDate(mdBackTestDate)

                    ' The backtest is out of date if the last run end date is
                    ' not the same as the new end date.
                    bTest = (Not dBTLast = tSettings.dBTEndDate)
                    bOutOfDate = (bOutOfDate Or bTest)
                End If


                'If we already have traded this symbol, never run the backtest again.
                'We assume that the recommendation and the position that opens matches.

                If bOutOfDate AndAlso goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False) Then
                    moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
                    If moSymbol.GetLong("Pos") <> 0 Then
                        bOutOfDate = False
                    End If
                End If


                ' Clients are told only when the flag flips, not on every call.
                If mbBacktestOutOfDate <> bOutOfDate Then
                    mbBacktestOutOfDate = bOutOfDate
                    ' Tell the clients to update.
                    Dim cli As IOTAnalyzeNotify
                    For Each cli In mcolNotify
                        If Not cli Is Nothing Then
                            cli.NotifyChange(CType(Me, IAnalyze), IOTAnalyzeNotify.enuAnalysisChangedType.eBacktestOutOfDate, 0, 0)
                        End If
                    Next cli

                End If
            End If

            Return bOutOfDate

        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

    ''' ---------------------------------------------------------------
    ''' Determine if we need to run signals of the specified periodicity
    ''' and compression.
    '''
    '''      The rules are:
    '''
    '''         One, if there are no timeframes yet.
    '''         Two, if the settings of the profile was changed.
    '''         Three, if a timeframe has no signals yet.
    Public Function NeedToRunSignals() As Boolean

        Dim bNeedToRunSignals As Boolean

        Try
            Dim nCtr As Integer

            ' A settings date equal to the last signal update also counts as a change.
            If (mnPCCount = 0) Or goVote.SettingsDate >= mdUpdatedSignals Then
                bNeedToRunSignals = True
            Else
                ' Any timeframe without signals, including those cleared by ResetOffset, forces a
                ' run.
                For nCtr = 0 To mnPCCount - 1
                    If matPCS(nCtr).oSignals Is Nothing Then
                        bNeedToRunSignals = True
                        Return bNeedToRunSignals
                    End If
                Next
                bNeedToRunSignals = False
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        Return bNeedToRunSignals
    End Function

    ''' ---------------------------------------------------------------
    ''' Get the which strategies the user wants us to test on for this
    ''' this symbol.
    ''' ---------------------------------------------------------------
    Private Sub GetSymbolEnabledStrategies(ByRef tSettings As TypeAnalyzeSettings)

        Dim sStrategies As String
        Dim anStrategies() As String

        ' Get enabled strategies
        moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
        sStrategies = Trim(moSymbol.GetString("Strategies"))
        ' "(none)" and "(all)" match in any case. An empty field counts as "(all)".
        If StrComp(sStrategies, "(none)", CompareMethod.Text) = 0 Then
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies._NoStrategies
        ElseIf StrComp(sStrategies, "(all)", CompareMethod.Text) = 0 _
          Or Len(sStrategies) = 0 Then
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies._AllStrategies
        Else
            ' Delemit strategies string
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies._SpecifiedStrategies
            ' A trailing backslash is removed so Split does not return an empty last name.
            ' Example: "Trend\Breakout\" becomes "Trend\Breakout", which splits into two names.
            If Len(sStrategies) > 1 Then
                If Right(sStrategies, 1) = "\" Then
                    sStrategies = Left(sStrategies, Len(sStrategies) - 1)
                End If
            End If
            anStrategies = Split(sStrategies, "\", , CompareMethod.Text)
            tSettings.asStrategies = anStrategies
        End If

    End Sub

#End Region

#Region " Analyzer "

    ' ---------------------------------------------------------------
    ' Run backtest, architect, compare, simulation, and tradetime.
    ' This includes: Create the P&L, create signals and patterns.
    ' Forward test statistics, Optimize, and any other related functions.
    '
    ' Also update the FocusList table with the statistics.
    ' ---------------------------------------------------------------
    Public Sub RunAnalysis(ByVal bForce As Boolean, ByVal bForceOptimize As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bCalcGroupStats As Boolean)

        Try
            Dim bUpdate As Boolean

            If moData Is Nothing = True Then
                Exit Sub
            End If

            ' Make sure the symbol exists in the focus list.  If not
            ' then don't analyze the symbol.  Can't save the data
            ' later in SetFieldsForSignals anyway.

            If Not goGlobals.Mode = enuMode.VolumeWatch _
          AndAlso moSymbol.SymbolExistsInFL(msSymbol, False) = False Then
                Exit Sub
            End If

            'Check to see if profilechanged is different from the last run time data date
            If Not goProfile.ChangedData = mdUpdatedData Then
                Initialize()
                mdUpdatedData = goProfile.ChangedData
            End If

            ' Analysis runs once the data load is done. It also runs at once for end-of-day and
            ' test profiles, and for the Sample, Train and Test neural network passes.
            bUpdate = (moData.DataLoadDone = True _
              Or goProfile.IsEODProfile = True _
              Or goProfile.IsTestProfile = True _
              Or nTrainingPass = enuNeuralNetworkPass.Sample Or nTrainingPass = enuNeuralNetworkPass.Train Or nTrainingPass = enuNeuralNetworkPass.Test)

            ' See if we need to run the backtest.
            ' Or force an update to the data
            If bUpdate Or bForce Then


                ' Set current offset to 0 so we start at the beginning.
                ResetOffset()

                ' ResetOffset has just cleared every timeframe's signals, so NeedToRunSignals
                ' inside RunSignals reports True.
                RunSignals(bForceOptimize, nTrainingPass, bCalcGroupStats)

            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the analysis for the specific periodicity and compression
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <remarks></remarks>
    Public Sub RunAnalysisAsNeeded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IAnalyze.RunAnalysisAsNeeded

        Try
            Dim tSettings As TypeAnalyzeSettings
            Dim oPeriod As CPeriod

            If moData Is Nothing = True Then
                Exit Sub
            End If

            ' Make sure the symbol exists in the focus list.  If not
            ' then don't analyze the symbol.  Can't save the data
            ' later in SetFieldsForSignals anyway.

            If moSymbol.SymbolExistsInFL(msSymbol, False) = False Then
                Exit Sub
            End If

            'Check to see if we have gotten the data from the server
            MarketDate = moData.TP(mnMinPeriodicity, mnMinCompression).MakeTradeDate(goGlobals.OT_Now())

            'Determine if we should run analysis or not
            If moData.DataLoadDone = True OrElse goProfile.ProfileMode = enuProfileMode.EndOfDay Then
                If NeedToTest() Then
                    'Run analysis (without forcing optimization)
                    ResetOffset()
                    RunSignals(True, enuNeuralNetworkPass._None, False)
                    Exit Sub
                End If
            End If

            'Find the right timeframe
            oPeriod = goVote.Period(nPeriodicity, nCompression)
            If oPeriod Is Nothing Then
                Throw New Exception("CAnalysis:NotifyBars: Specified periodicity is not in the list")
            End If

            If oPeriod.Analyze = True Then
                'Get the settings of analysis
                goProfile.GetAnalyzeSettings(mnMinPeriodicity, mnMinCompression, tSettings)
                GetSymbolEnabledStrategies(tSettings)

                'Update the last optimized date
                tSettings.dLastOptimized = mdUpdatedBackTest
                tSettings.dBTRunDate = goGlobals.OT_Now()
                moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)

                'Run the analysis for this timeframe (calculate indicators, learning and so on)
                RunSignalsPC(oPeriod, tSettings, False, False)


            End If

            'Notify the client that we have analysis done
            NotifyClientsPC(oPeriod.Periodicity, oPeriod.Compression)


            'update focus list data being the date of the signals.
            goOTProcessCallback.frmFocusListDataChanged()

            'When LiveData is on, this will update the row caption
            'for live data symbols
            goOTProcessCallback.frmFocusListRefreshRow(msSymbol, msCountry, msExchange, mnSymbolType)
            ' CLEAR OUT THE MENU BAR
            goProcess.ProcessMajor = ""


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' ---------------------------------------------------------------
    ''' Run the Signals
    ''' ---------------------------------------------------------------
    Private Sub RunSignals(ByVal bForceOptimize As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bCalcGroupStats As Boolean)

        Dim bNeedToRunSignals As Boolean
        Dim bNeedToTest As Boolean
        Dim bAnalyzed As Boolean
        Dim nCtr As Integer
        Dim oPeriod As CPeriod
        Dim tSettings As TypeAnalyzeSettings

        ' Reload the settings in the profile, the date the analysis settings
        ' were changed by the user.
        goProfile.GetAnalyzeSettings(mnMinPeriodicity, mnMinCompression, tSettings)
        GetSymbolEnabledStrategies(tSettings)

        'Update the last optimized date
        tSettings.dBTRunDate = goGlobals.OT_Now()
        tSettings.dLastOptimized = mdUpdatedBackTest
        tSettings.nPass = nTrainingPass

        ' Run one pass at a time.  We cannot continue until we update the
        ' indicators.
        bNeedToRunSignals = NeedToRunSignals()

        ' Forcing optimization always counts as needing a backtest.
        bNeedToTest = (bForceOptimize) Or (NeedToTest())

        ' Three conditions must hold: DontTestOpenPositions is on, the Pos field is nonzero, and
        ' BTEnd is stored as 1/2/1970 or later. Then the full backtest is skipped and each
        ' timeframe is optimized only as needed, starting from its stored BTStart date. Signals
        ' are still recalculated.
        If bForceOptimize = False _
          AndAlso goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False) _
          AndAlso moSymbol.GetLong("Pos") <> 0 Then
            tSettings.dSymBTEndDate = moSymbol.GetDate("BTEnd", True)
            If tSettings.dSymBTEndDate >= #1/2/1970# Then
                tSettings.bOptimizeAsNeeded = True
                bNeedToTest = False
                bNeedToRunSignals = True
            End If
        End If

        ' Before a backtest, the stored signal fields for every timeframe and strategy are written
        ' as Null. In Simulation the data is first reduced with ReduceBars.
        If bNeedToTest Then
            If goProfile.ProfileMode = enuProfileMode.Simulation Then
                CType(moData, CRTData).ReduceBars()
            End If
            ResetFields()
        End If

        ' Run the signals.
        If (bNeedToRunSignals) Or (bNeedToTest) Then

            ' All strategies.
            'Don't record the systems information here...the windows
            'will do that when needed.
            moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            ' Orders saved for this symbol under the current profile are deleted before new
            ' signals are produced.
            goVote.DeleteSymbolOrders(goProfile.Name, msSymbol, msCountry, mnSymbolType)


            ' The Sample pass is one call with no data source, made before the timeframe loop. The
            ' pass then becomes Train, so each timeframe runs as Train and the Complete call after
            ' the loop also fires.
            If tSettings.nPass = enuNeuralNetworkPass.Sample Then
                goVote.Analyze(Nothing, enuPeriodicity.CurrentDefaultValue, 1, 0, 0, False, tSettings, moSymbol, Nothing, Nothing)
                tSettings.nPass = enuNeuralNetworkPass.Train 'Set it back to the next pass
            End If

            For nCtr = 0 To (goVote.NumPeriods - 1)
                oPeriod = goVote.Period(nCtr)
                If oPeriod.Analyze = True Then
                    ' In Chart mode, only timeframes at or above the main chart's are run: a
                    ' higher periodicity, or the same periodicity with equal or greater
                    ' compression. Other modes run every analyzed timeframe.
                    If goGlobals.Mode <> enuMode.Chart _
                      OrElse (oPeriod.Periodicity >= goGlobals.MainPeriodicity _
                      AndAlso (oPeriod.Periodicity <> goGlobals.MainPeriodicity _
                      OrElse oPeriod.Compression >= goGlobals.MainCompression)) Then

                        'Grab the begin date as a starting place if we are optimizing
                        '  on this timeframe only.
                        If tSettings.bOptimizeAsNeeded Then
                            tSettings.dSymBTStartDate = moSymbol.GetDate(oPeriod.FieldPrefix() & "BTStart", False)
                        End If

                        RunSignalsPC(oPeriod, tSettings, bNeedToTest, bCalcGroupStats)

                        ' Flag whether we optimized our system
                        bAnalyzed = (bAnalyzed) Or ((bNeedToTest) Or (tSettings.bOptimized))

                        'Save the voteline
                        If goGlobals.ChartSpeed = enuChartSpeed.SaveAnalysis Then
                            SaveVoteLine(oPeriod.Periodicity, oPeriod.Compression)
                        End If

                    End If
                End If
            Next

            ' Backtest dates are stored only when at least one timeframe was tested or optimized.
            ' Otherwise the earlier dates stay and NeedToTest still compares against them.
            If bAnalyzed Then
                SaveAnalysisFields(tSettings)
            End If

            ' A Train pass ends with one more call marked Complete, again with no data source.
            If tSettings.nPass = enuNeuralNetworkPass.Train Then
                tSettings.nPass = enuNeuralNetworkPass.Complete

                goVote.Analyze(Nothing, enuPeriodicity.CurrentDefaultValue, 1, 0, 0, False, tSettings, moSymbol, Nothing, Nothing)
            End If

        End If

        ' The data object may have been released while the analysis ran, because group statistics
        ' call DoEvents. Without it, nothing is notified.
        If moData Is Nothing Then Exit Sub

        NotifyClients()

        'update the data/time of the signals inthe fl
        goOTProcessCallback.frmFocusListDataChanged()

        'When LiveData is on, this will update the row caption
        'for live data symbols
        goOTProcessCallback.frmFocusListRefreshRow(moData.Symbol, moData.Country, moData.Exchange, moData.SymbolType)


        goProcess.ProcessMajor = ""

    End Sub

    ''' ---------------------------------------------------------------
    ''' Runs the signal for the specified periodicity and compression
    ''' ---------------------------------------------------------------
    Private Sub RunSignalsPC(ByVal oPeriod As CPeriod, ByRef tSettings As TypeAnalyzeSettings, ByVal bOptimize As Boolean, ByVal bCalcGroupStats As Boolean)

        Dim bRun As Boolean
        Dim oPatternInfo As CPatternInfo = New CPatternInfo
        Dim oPatternInfoPrev As CPatternInfo = New CPatternInfo
        Dim oDP As COTDPBase
        Dim oDPCopy As COTDPBase
        Dim oDPLab As COTDPBase
        Dim nBegin As Integer
        Dim nEnd As Integer  'ending record of analysis
        Dim nIndex As Integer
        Dim oSignals As CVotingSignalsBase

        Dim oTP As INSTradePeriodPC
        Dim dTimeStart As Double
        Dim dTimeEnd As Double
        Dim dTimePatterns As Double
        Dim sTemp As String
        Dim dTimeOverall As Double
        Try
            If moData Is Nothing = True Then
                Exit Sub
            End If

            'Get the data to process on
            oDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
            If oDP Is Nothing Then Exit Sub


            If oDP.NumRec = 0 Then Exit Sub

            'Make sure the timeframe is in the list
            nIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
            If nIndex < 0 Then Exit Sub

            dTimeOverall = Timer

            'Determine if we only want to update the symbol data
            bRun = (Not goGlobals.GroupTrader) _
              Or (goProfile.RunStrategiesOnGroups) _
              Or (Not moData.IsGroupSymbol)
            ' Group statistics are calculated only in Group Trader mode, and only for group
            ' symbols or group symbol classes.
            bCalcGroupStats = (bCalcGroupStats) _
              And (goGlobals.GroupTrader) _
              And (moData.IsGroupSymbol Or moData.IsGroupSymbolClass)


            ' This is cleared per timeframe so the caller can tell whether this timeframe was
            ' optimized.
            tSettings.bOptimized = False

            'Alert the user

            If bRun Then
                If tSettings.nPass = enuNeuralNetworkPass._None Then
                    goProcess.ProcessMajor = TL("%1: Analyzing %2...", msSymbol, oPeriod.DescriptionTL)
                Else
                    goProcess.ProcessMajor = TL("%1: Collecting Samples...", msSymbol)
                End If
            End If

            oTP = moData.TP(oPeriod.Periodicity, oPeriod.Compression)
            ' Both flags are cleared again after pattern analysis and in the Catch block. Any new
            ' exit added between here and there must clear them too.
            goAnalyzeServer.Busy = True
            goDataServer.PausedVoting = True

            'Set the beginning bar of analysis
            '--Our backtest will always start from the beginning of the data.
            nBegin = 0
            ' nEnd is a record count, not the last index. A value of 0 when bRun is False means
            ' Analyze covers no bars.
            nEnd = CInt(IIf(bRun, oDP.NumRec, 0))

            tSettings.bFullRun = mbFullRun

            'Grab the settings for signal stats

            tSettings.bStatsAtLastBar = goGlobals.UseLastBarOfData()
            tSettings.dStatsDate = oTP.MakeTradeDate(goGlobals.OT_Now())


            dTimePatterns = Timer


            goVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nBegin, nEnd, bOptimize, tSettings, moSymbol, Nothing, oSignals)

            If bCalcGroupStats Then
                RunGroupSignalsPC(oPeriod, oSignals)
            End If

            'To save memory during simulation and backtest,
            '  we remove the indicator columns from the
            '  datasource
            '  (we will recalculate them as needed later )
            If goProfile.ProfileMode = enuProfileMode.EndOfDay OrElse goGlobals.Mode = enuMode.Compare Then
                ' In end-of-day profiles and Compare mode, the indicator columns are dropped after
                ' voting. CalculateIndicatorColumns runs next and builds its own indicator objects
                ' from the data.
                oDP.RemoveCalculations(False)
            End If

            'Calculate any indicator columns
            CalculateIndicatorColumns(oDP, oPeriod)

            goGlobals.TotalTimeSignals = goGlobals.TotalTimeSignals + (Timer - dTimePatterns)

            goGlobals.NumRunsSignals = goGlobals.NumRunsSignals + 1

            goProcess.ProcessMajor = TL("%1: ", msSymbol)

            ' Patterns are analyzed and the focus list is updated only on normal runs. Neural
            ' network passes skip both.
            If tSettings.nPass = enuNeuralNetworkPass._None Then

                ' oDPCopy refers to the same data object as oDP.
                oDPCopy = oDP
                ' Get patterns in Lab mode and for all timeframes.
                '  If we are in lab mode, only analyze during the training period
                If goGlobals.LabModeBegin Then
                    ' In lab mode, training-period patterns go into oPatternInfo and the final
                    ' patterns into oPatternInfoPrev. Outside lab mode, oPatternInfoPrev holds the
                    ' current patterns.
                    Dim nLastRecToAnalyze As Integer

                    nLastRecToAnalyze = oDP.FindRecordByDate(goGlobals.LabModeEndDataDate)

                    ' The argument is one past the index found for the lab end date.
                    oDPLab = oDPCopy.Copy(nLastRecToAnalyze + 1)
                    goPatternMgr.AnalyzePatterns(goProfile.Name, oDPLab, goIndiLib, oPatternInfo)

                    ' Need all data to determine the final patterns.
                    oDPLab = oDPCopy.Copy(oDP.FindRecordByDate(goGlobals.OT_Now()) + 1)
                    goPatternMgr.GetFinalPatterns(oDPLab, oPatternInfoPrev, oDPLab.NumRec - 1)

                Else

                    dTimeStart = Timer
                    If goPatternMgr.PatternsEnabled And goGlobals.Mode <> enuMode.VolumeWatch Then

                        goPatternMgr.AnalyzePatterns(goProfile.Name, oDP, goIndiLib, oPatternInfoPrev)

                        If goPatternTool.IsManagerLoaded Then

                            goPatternTool.AnalyzePatternForSymbol(moSymbol, oDP, goIndiLib, oPeriod.Periodicity, oPeriod.Compression)

                        End If

                    End If
                    dTimePatterns = Timer - dTimeStart
                    goGlobals.TotalTimePatterns = goGlobals.TotalTimePatterns + dTimePatterns
                    goGlobals.NumRunsPatterns = goGlobals.NumRunsPatterns + 1


                End If

            End If


            'Release the analyze server
            goAnalyzeServer.Busy = False
            goDataServer.PausedVoting = False


            'Make sure we haven't lost the symbol...

            If moData Is Nothing Then Exit Sub

            ' Results are stored only after the data object is confirmed. lOffset becomes the
            ' record count.
            matPCS(nIndex).oSignals = oSignals
            matPCS(nIndex).lOffset = oDP.NumRec

            matPCS(nIndex).dForwardTestStart = tSettings.dFTStartDate
            matPCS(nIndex).dForwardTestEnd = tSettings.dFTEndDate

            If tSettings.nPass = enuNeuralNetworkPass._None Then
                ' Get patterns in Lab mode and for all timeframes.

                If goGlobals.LabModeBegin Then

                    UpdateFL(oSignals, oPeriod, oDP, oTP, tSettings, oPatternInfo, matPCS(nIndex).stats, matPCS(nIndex).colStats)

                    If goPatternMgr.PatternsEnabled Then

                        ' Update the pattern strength data for the specified time period
                        ' so the FL will be accurate.
                        If tSettings.bFloatingBacktest Then
                            UpdatePSLab(oDP, tSettings.dBTEndDate, oTP)
                            UpdatePatternsInfoInLabMode(oDP, oTP, tSettings.dBTEndDate)
                        Else
                            UpdatePSLab(oDP, goGlobals.LabModeStartDate, oTP)
                            UpdatePatternsInfoInLabMode(oDP, oTP, goGlobals.LabModeStartDate)
                        End If
                    End If

                Else
                    dTimeStart = Timer
                    ' Update the Focus List Table
                    UpdateFL(oSignals, oPeriod, oDP, oTP, tSettings, oPatternInfoPrev, matPCS(nIndex).stats, matPCS(nIndex).colStats)

                    dTimeEnd = Timer - dTimeStart
                    goGlobals.TotalTimeUpdateFL = goGlobals.TotalTimeUpdateFL + dTimeEnd
                    goGlobals.NumUpdatesFL = goGlobals.NumUpdatesFL + 1


                    dTimeStart = Timer

                    ' Update the Pattern Strength table.
                    If goPatternMgr.PatternsEnabled _
                      And goGlobals.Mode <> enuMode.VolumeWatch Then

                        ' The stored pattern info is replaced by the current one when
                        ' UpdatePatternStrengh returns True, which every completed call does.
                        If UpdatePatternStrengh(oDP, oPatternInfoPrev, matPCS(nIndex).oPatternInfo) Then
                            matPCS(nIndex).oPatternInfo = oPatternInfoPrev
                        End If
                    End If
                    dTimeEnd = Timer - dTimeStart
                    goGlobals.TotalTimeUpdatePS = goGlobals.TotalTimeUpdatePS + dTimeEnd
                    goGlobals.NumUpdatesPS = goGlobals.NumUpdatesPS + 1


                End If
                'Update the mini contract margins if it was calculated
                If goProfile.ProfileType = enuProfileType.Futures _
                And mnSymbolType = enuSymbolType.Futures _
                And oPeriod.Periodicity = goProfile.MinPeriodicity _
                And oPeriod.Compression = goProfile.MinCompression Then

                    ' Margin and typical price are stored only for futures symbols in a futures
                    ' profile, on the profile's smallest timeframe. When the margin is not yet
                    ' valid, it is computed from the last close.
                    If oDP.ProfitData.IsMarginValid = False Then
                        oDP.ProfitData.Calculate(oDP.NumRec - 1, oDP.Close(oDP.NumRec - 1), _
                         oDP.NumRec - 1, oDP.Close(oDP.NumRec - 1))
                    End If

                    moSymbol.SetDouble("Margin", oDP.ProfitData.Margin)
                    moSymbol.SetDouble("Typical", oDP.Close(oDP.NumRec - 1))

                End If

                goProcess.ProcessMajor = TL("Done")


            End If


            ' Averages are in milliseconds per run. Example: TotalTimeSignals of 2.5 s over 10
            ' runs gives "S=250.0,". The trailing comma is cut before display.
            If goGlobals.DebugStats Then
                If goGlobals.NumRunsSignals > 0 Then
                    sTemp = sTemp & "S=" _
                      & Format(goGlobals.TotalTimeSignals * 1000 _
                      / goGlobals.NumRunsSignals, "0.0") & ","
                End If
                If goGlobals.NumRunsPatterns > 0 Then
                    sTemp = sTemp & "P=" _
                      & Format(goGlobals.TotalTimePatterns * 1000 _
                      / goGlobals.NumRunsPatterns, "0.0") & ","
                End If
                If goGlobals.NumUpdatesFL > 0 Then
                    sTemp = sTemp & "FL=" _
                      & Format(goGlobals.TotalTimeUpdateFL * 1000 _
                      / goGlobals.NumUpdatesFL, "0.0") & ","
                End If
                If goGlobals.NumUpdatesFL > 0 Then
                    sTemp = sTemp & "PS=" _
                      & Format(goGlobals.TotalTimeUpdatePS * 1000 _
                      / goGlobals.NumUpdatesPS, "0.0") & ","
                End If
                goProcess.DebugStats(Left(sTemp, Len(sTemp) - 1))
            End If
            If Not goGlobals.LabModeBegin Then
                dTimeEnd = (Timer - dTimeOverall)
                goGlobals.TotalTimeAnalysis = goGlobals.TotalTimeAnalysis + dTimeEnd
                goGlobals.NumAnalysis = goGlobals.NumAnalysis + 1
                ' This is integer division of the total in milliseconds by the run count. Lab-mode
                ' runs are left out of this average.
                goProcess.AnalyzeTime(CInt(goGlobals.TotalTimeAnalysis * 1000) \ goGlobals.NumAnalysis)
            End If


        Catch ex As Exception

            ' The busy and paused-voting flags set before the analysis must be cleared here as
            ' well. Otherwise a failed run would leave the analyze server busy and voting paused
            ' for every later symbol. The error is then rethrown to the caller.
            goAnalyzeServer.Busy = False
            goDataServer.PausedVoting = False

            'Note, the function that calls this backtest checks directly for the
            'condition where the formula is not loaded or the function fails.

            Throw New CException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the symbols data with the indicator columns
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculateIndicatorColumns(ByVal oDP As CNSDPBase, ByVal oPeriod As CPeriod)
        Dim sFieldsName() As String = Nothing
        Dim sFieldsSetting() As String = Nothing
        Dim fFieldValue As Single

        Dim nStartFlags As Integer = goProfile.GetIndicatorColumns(sFieldsName, sFieldsSetting)
        ' A count of zero or less means no indicator columns are configured, and the focus list is
        ' not touched.
        If nStartFlags <= 0 Then Exit Sub
        Dim sFieldPrefix As String = CPeriod.FieldPrefix(oDP.Periodicity, oDP.Compression)

        '==================================================================================
        ' The fields are prefixed with the analysis timeframe of the datasource.
        '==================================================================================
        Dim sSQL As String
        Dim nCtr As Integer

        ' All columns go into one UPDATE. Example with prefix P and columns A and B: UPDATE
        ' [FocusList] SET [PA] = 1.5,[PB] = Null WHERE .... A column that cannot be calculated is
        ' written as Null, so no earlier value remains.
        sSQL = "UPDATE [FocusList] SET "

        For nCtr = 0 To nStartFlags - 1
            sSQL = sSQL & "[" & sFieldPrefix & sFieldsName(nCtr) & "] = "
            If CalculateIndicatorColumn(oDP, sFieldsSetting(nCtr), fFieldValue) Then
                sSQL = sSQL & NumericToUS(fFieldValue)
            Else
                sSQL = sSQL & "Null"
            End If

            If nCtr < nStartFlags - 1 Then
                sSQL = sSQL & ","
            End If
        Next nCtr
        sSQL = sSQL & String.Format(" WHERE [Symbol]='{0}' AND [Country]='{1}' AND [ExchangeName]='{2}' AND [Type]={3}", _
                                     SQLFixup(oDP.Symbol), SQLFixup(oDP.Country), SQLFixup(oDP.Exchange), CInt(oDP.SymbolType))

        goGlobals.gdbProfile.Execute(sSQL)
    End Sub

    ''' <summary>
    ''' Calculates a indicator object for the datasource
    ''' </summary>
    ''' <param name="oDP"></param>
    ''' <param name="sSettings"></param>
    ''' <param name="fValue"></param>
    ''' <remarks></remarks>
    Private Function CalculateIndicatorColumn(ByVal oDP As CNSDPBase, ByVal sSettings As String, ByRef fValue As Single) As Boolean

        Dim bEnabled As Boolean
        Dim sIndicatorClass As String
        Dim sIndicatorName As String
        Dim nNumParameters As Integer

        Dim afParameterSingle() As Single
        Dim asParameterName() As String = Nothing
        Dim asParameterString() As String
        Dim anParameterType() As enuParamType
        Dim afParameter As Single()

        Dim bNA As Boolean
        Dim oIndicator As CIndicatorBase
        Dim afResult() As Single

        ' Parse setting.
        If Not CProfile.ReadIndicatorColumnSettings(sSettings, bEnabled, sIndicatorClass, sIndicatorName, nNumParameters, asParameterName, anParameterType, afParameterSingle, asParameterString) Then Return False

        ' Determine if we are to do this indicator.
        If Not bEnabled Then Return False

        ' Create indicator object.
        oIndicator = CreateIndicatorObject(sIndicatorClass, nNumParameters, anParameterType, afParameterSingle, asParameterString)
        If oIndicator Is Nothing Then Return False

        ' Do calculation
        If Not oIndicator.GetEntryFilterData(oDP, New OTIndi2008.CIndicatorLib, afResult, afParameter, bNA) Then
            ' On the chance this fails.  For example, many 1 day timeframes for a symbol
            ' with few records for the ADX datasource.
            oIndicator.Dispose()
            Return False

        End If
        oIndicator.Dispose()

        ' A not-available result returns False, so the column is written as Null.
        If bNA Then Return False

        'Pick the last point on the datasource
        fValue = afResult(oDP.NumRec - 1)
        Return True

    End Function


    ''' <summary>
    ''' Reads and creates a indicator based on properties
    ''' </summary>
    ''' <param name="sIndicatorClass"></param>
    ''' <param name="nNumParameters"></param>
    ''' <param name="anParameterType"></param>
    ''' <param name="afParameterSingle"></param>
    ''' <param name="asParameterString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateIndicatorObject(ByVal sIndicatorClass As String, ByVal nNumParameters As Integer, ByVal anParameterType() As enuParamType, ByVal afParameterSingle() As Single, ByVal asParameterString() As String) As CIndicatorBase
        Dim oIndicator As CIndicatorBase
        Dim nIndex As Integer

        ' The class is created by COM ProgID from "OTIndi2008." plus the configured class name.
        ' Each parameter is then set as a string or a number according to its type.
        oIndicator = CType(CreateObject("OTIndi2008." & sIndicatorClass, ""), CIndicatorBase)

        For nIndex = 0 To nNumParameters - 1
            If anParameterType(nIndex) = enuParamType.PARAMETER_STRING Then
                oIndicator.ParameterValueString(nIndex) = asParameterString(nIndex)
            Else
                oIndicator.ParameterValue(nIndex) = afParameterSingle(nIndex)
            End If
        Next nIndex

        Return oIndicator
    End Function


    ''' <summary>
    ''' Run the group signals for the specified periodictity
    ''' </summary>
    ''' <param name="oPeriod"></param>
    ''' <remarks></remarks>
    Private Sub RunGroupSignalsPC(ByVal oPeriod As CPeriod, ByVal oSignals As INSVotingSignals)

        If moData Is Nothing = True Then
            Exit Sub
        End If

        Dim oDP As COTDPBase
        Dim nIndex As Integer

        ' Get the data to process on
        oDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
        If oDP Is Nothing Then Exit Sub

        If oDP.NumRec = 0 Then Exit Sub

        'Make sure the timeframe is in the list
        nIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
        If nIndex < 0 Then Exit Sub

        Dim oData As IOTRTData = moData
        ' Calculates the group trader stats

        Dim nStrategy As Integer
        Dim sStat As TSTATS
        Dim group_settings As TypeGroupTraderSettings
        goProfile.LoadGroupTraderSettings(group_settings)
        ' There is one statistics run per strategy enabled for this timeframe, then one more for
        ' "All Strategies".
        For nStrategy = 0 To goVote.NumStrategies - 1

            If goVote.IsTimeFrameEnabledForStrategy(goVote.Strategy(nStrategy), oPeriod.Periodicity, oPeriod.Compression) Then
                goProcess.ProcessMajor = TL("%1: Calculating %2 Group's Statistics for %3...", _
                   msSymbol, oPeriod.DescriptionTL, goVote.Strategy(nStrategy))

                goOTProcessCallback.CalculateGroupStatisticsPC(msSymbol, msCountry, msExchange, mnSymbolType, oData.SymbolClass, oData.RelativeSymbol, oPeriod.Periodicity, oPeriod.Compression, goVote.Strategy(nStrategy), False, group_settings, sStat)

                ' When group symbols are not run through strategies, the vote line is replaced by
                ' the group signal. Otherwise only the group fields are merged. DoEvents after
                ' each strategy lets other events run, so this object's state can change between
                ' iterations.
                SetGroupSignalStats(oSignals, oPeriod, goVote.Strategy(nStrategy), oDP.NumRec, Not group_settings.bRunStrategiesOnGroupSymbols, sStat)

                'allow key processing
                goProcess.DoEvents(True)
            End If

        Next nStrategy

        goProcess.ProcessMajor = TL("%1: Calculating %2 Group's Statistics for %3...", msSymbol, oPeriod.DescriptionTL, "All Strategies")
        goOTProcessCallback.CalculateGroupStatisticsPC(msSymbol, msCountry, msExchange, mnSymbolType, oData.SymbolClass, _
            oData.RelativeSymbol, oPeriod.Periodicity, oPeriod.Compression, "All Strategies", False, group_settings, sStat)
        SetGroupSignalStats(oSignals, oPeriod, "All Strategies", oDP.NumRec, Not group_settings.bRunStrategiesOnGroupSymbols, sStat)


    End Sub


    ''' <summary>
    ''' Sets the group stats into the signal data structure so that
    ''' any visual displays of the signals data will have the latest
    ''' group's data.
    ''' </summary>
    ''' <param name="oSignals"></param>
    ''' <param name="oPeriod"></param>
    ''' <param name="sStrategy"></param>
    ''' <param name="nNumRecs"></param>
    ''' <param name="bSetVoteLineSignals"></param>
    ''' <param name="groupStats"></param>
    ''' <remarks></remarks>
    Private Sub SetGroupSignalStats(ByVal oSignals As INSVotingSignals, ByVal oPeriod As CPeriod, _
                ByVal sStrategy As String, ByVal nNumRecs As Integer, ByVal bSetVoteLineSignals As Boolean, ByRef groupStats As TSTATS)

        Dim bAllStrategy As Boolean
        Dim nCtr As Integer
        Dim anCount() As Integer
        Dim anIndex() As Integer
        Dim anValue() As Short
        Dim nUpdate As Integer
        Dim oIBSignals As INSVotingSignals
        Dim tStats As TSTATS
        Dim anVoteLineValue() As Short
        Dim anVoteLineIndex() As Short

        ' An empty name and "All Strategies" (any case) both select the top-level signals.
        If sStrategy = "" Or StrComp(sStrategy, "All Strategies", CompareMethod.Text) = 0 Then
            oIBSignals = oSignals

            bAllStrategy = True
        Else
            oIBSignals = oSignals.GetSignals(sStrategy)
        End If

        ' Gets the one strategy to modify or update.
        If oIBSignals Is Nothing Then Exit Sub

        If bSetVoteLineSignals Then

            ' Release the child signals before setting the vote line again.
            If bAllStrategy Then
                ' For all strategies, only each child's own children are cleared. For a single
                ' strategy, its direct children are cleared.
                For nCtr = 0 To oIBSignals.NumChildSignals - 1
                    oIBSignals.ChildSignals(nCtr).NumChildSignals = 0
                Next

            Else

                oIBSignals.NumChildSignals = 0 ' Release memory to save RAM.

            End If

            ' With a nonzero group signal and at least one record, the vote line gets one entry at
            ' the last bar, carrying lGSig as its count. Otherwise nUpdate is 0 and no entries are
            ' set.
            If groupStats.lGSig <> 0 And nNumRecs > 0 Then
                ReDim anCount(0)
                ReDim anIndex(0)
                ReDim anValue(nNumRecs - 1)

                anCount(0) = groupStats.lGSig
                anIndex(0) = nNumRecs - 1
                anValue(nNumRecs - 1) = 0
                nUpdate = 1
            Else
                nUpdate = 0
            End If

            oIBSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, nUpdate, anCount, anIndex, anVoteLineValue, anVoteLineIndex)
            oIBSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, groupStats)

        Else

            ' Load the current stats
            oIBSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)

            ' Update the group fields only!
            tStats.lGSig = groupStats.lGSig
            ' Only the group signal and its count change. The rest of the current stats are
            ' written back unchanged.
            tStats.fGSigCount = groupStats.fGSigCount
            oIBSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
        End If

    End Sub


    ' ---------------------------------------------------------------
    ' Update the Focus List Fields.  Don't skip any updates to the focus list because we
    '  have to always preserve the PName, PAT, and STR since we only update them only when
    '  we start up the system.  If we skip the following updates, then you could get funny results
    '  until you exit the system.  For example, the Back Date of the pattern is the signal date
    '  that started the same pattern.
    ' ---------------------------------------------------------------
    Private Sub UpdateFL(ByVal oSignals As INSVotingSignals, ByVal oPeriod As CPeriod, ByVal oDP As COTDPBase, _
        ByVal oTP As INSTradePeriodPC, ByRef tSettings As TypeAnalyzeSettings, ByVal oPatternInfo As CPatternInfo, _
        ByRef tStrategyStats As TSTATS, ByVal colStats As SortedList(Of String, TSTATS))

        Dim bUpdate As Boolean
        Dim bPresent As Boolean
        Dim colUpdate As SortedList(Of String, TSTATS) = New SortedList(Of String, TSTATS)
        Dim stat As TSTATS
        Dim stat0 As TSTATS
        Dim oSignal As INSVotingSignals
        Dim nStrategy As Integer
        Dim qd As QueryDef
        Dim sStrategy As String
        Dim tStats As TSTATS

        'Get the best strategy.
        oSignal = oSignals.GetSignals(goVote.BestStrategy)

        ' The best strategy's stats are written to the symbol row, which uses an empty strategy
        ' name. With no best strategy, zeroed stats are written.
        If Not oSignal Is Nothing Then
            oSignal.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)

            If Not EqualStatsFL(tStats, tStrategyStats) Then

                ' Keep track of the Days In Signal Bars so the Focus List Table
                ' can update the strategy favorability state correctly.

                SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, False, tStats, Nothing)

                tStrategyStats = tStats
            End If
        Else
            SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, False, stat0, Nothing)
        End If
        ' Strategy signals are collected as parameters on this master query and written in one
        ' Execute at the end.
        qd = goProfile.Get_MasterStrategyQuery(oPeriod.Periodicity, oPeriod.Compression, oSignals)

        ' Get the strategies.
        ' Save new signals on disk.
        For nStrategy = 0 To oSignals.NumChildSignals - 1

            'Remember the stats of this particular strategy.
            oSignal = oSignals.ChildSignals(nStrategy)
            oSignal.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)

            ' See if update is required.
            bPresent = colStats.ContainsKey(oSignal.UniqueId)
            If bPresent Then
                stat = colStats.Item(oSignal.UniqueId)
                bUpdate = (Not EqualStatsFL(tStats, stat))
            Else
                bUpdate = True
            End If

            ' If the stats are different, mark them for saving.
            If bUpdate = True Then

                colUpdate.Add(oSignal.UniqueId, tStats)

                If bPresent Then
                    colStats.Remove(oSignal.UniqueId)
                End If
                colStats.Add(oSignal.UniqueId, tStats)

            End If

            'Save the closed and open positions to a file for reports
            If goProfile.EnableDataForReports = True Then
                oSignal.SaveOrders(oDP, goProfile.Name, oPeriod.Periodicity, oPeriod.Compression, tSettings)
            End If
            ' Dump the signal information for inspection.
            DumpLabSignals(Me, oDP, oTP, oSignal, tSettings, oSignal.UniqueId, _
              oPeriod.Periodicity, oPeriod.Compression, oPatternInfo)
        Next

        ' Save unselected strategies
        For nStrategy = 0 To goVote.NumStrategies() - 1
            sStrategy = goVote.Strategy(nStrategy)

            If goVote.IsTimeFrameEnabledForStrategy(sStrategy, oPeriod.Periodicity, oPeriod.Compression) Then

                ' colUpdate and colStats are keyed by UniqueId but looked up here by strategy
                ' name. A changed signal is written only where the two agree.
                If colUpdate.ContainsKey(sStrategy) Then
                    stat = colUpdate.Item(sStrategy)
                    SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, False, stat, qd)
                Else
                    ' Optimized or not we are up to date now.

                    If colStats.ContainsKey(sStrategy) Then
                        ' If the signal didn't change, there is
                        ' no need to write to disk again; just set the mask.
                        If Not qd Is Nothing Then
                            ' An unchanged signal only sets the master-query parameter from the
                            ' cached stats, without rewriting the stats row.
                            stat = colStats.Item(sStrategy)
                            qd.Parameters("par" & sStrategy).Value = MaskSignal(stat.sig, CInt(stat.DaysInSig))
                        End If
                    Else
                        ' A strategy with no result yet gets zeroed stats.
                        SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, False, stat0, qd)
                    End If
                End If
            Else

                ' Strategies disabled for this timeframe always get zeroed stats and no
                ' master-query parameter.
                SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, False, stat0, Nothing)
            End If
        Next

        ' Save the total symbol position
        oSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
        ' The combined stats of all strategies are cached under "All Strategies".
        bPresent = colStats.ContainsKey("All Strategies")
        If bPresent Then
            stat = colStats.Item("All Strategies")
            bUpdate = (Not EqualStatsFL(tStats, stat))
        Else
            bUpdate = True
        End If

        If bUpdate Then
            SetFieldsForSignals("All Strategies", oPeriod.Periodicity, oPeriod.Compression, False, tStats, Nothing)
            If bPresent Then
                colStats.Remove("All Strategies")
            End If
            colStats.Add("All Strategies", tStats)
        End If


        'Save the closed and open positions to a file for reports
        If goProfile.EnableDataForReports = True Then
            oSignals.SaveOrders(oDP, goProfile.Name, oPeriod.Periodicity, oPeriod.Compression, tSettings)
        End If

        ' dump the signal information for inspection.
        DumpLabSignals(Me, oDP, oTP, oSignals, tSettings, "", oPeriod.Periodicity, oPeriod.Compression, oPatternInfo)

        ' The symbol keys are set last. Then all strategy parameters are written in one statement.
        If Not qd Is Nothing Then
            qd.Parameters("parSYMBOL").Value = msSymbol
            qd.Parameters("parCOUNTRY").Value = msCountry
            qd.Parameters("parEXCHANGE").Value = msExchange
            qd.Parameters("parSYMBOLTYPE").Value = mnSymbolType
            qd.Execute()
        End If

        ' NeedToRunSignals compares the settings date against this time.
        mdUpdatedSignals = goGlobals.OT_Now()
    End Sub


    ' ---------------------------------------------------------------
    ' Update the pattern strength data.  Note we don't update the
    '  focus list table for the periodicity.  That will be done when
    '  we anaylze that timeframe.
    ' ---------------------------------------------------------------
    Private Sub UpdatePSLab(ByVal oDP As COTDPBase, ByVal dStartDate As Date, _
      ByVal oTP As INSTradePeriodPC)

        ' This runs only when lab-mode dumping is on.
        If Not goGlobals.LabmodeDump Then Exit Sub

        Dim nStrength As enuPatternPower

        ' Do the following to build the PS_x label tables.
        nStrength = CType(goToolBars.TB.PatternPower, enuPatternPower)
        UpdatePSStats(oDP, dStartDate, oTP)

        If goGlobals.LabShowPatterns Then
            UpdateSymbolPatternStats(oDP, nStrength)
        End If
    End Sub

    Private Sub UpdateSymbolPatternStats(ByVal oDP As INSDP, ByVal nStrength As enuPatternPower)

        Dim dDate As Date
        Dim nCtr As Integer
        Dim oPeriod As CPeriod
        Dim sStatsTable As String

        ' The table name ends in the strength's number, for example "PatternStats3" for strength
        ' 3.
        sStatsTable = "PatternStats" & CInt(nStrength)
        goProcess.ProcessMajor = TL("Updating FocusList Table with Patterns")
        For nCtr = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(nCtr)
            'Find the date to use if we are in lab mode
            If goGlobals.LabModeBegin And (goGlobals.LabShowPatterns _
             And nStrength < enuPatternPower.PowerDT And nStrength > 0) Then

                ' dDate keeps its default unless this lab-mode condition holds.
                ' UpdateSymbolPatternStatsFL adds the date filter under its own lab-mode
                ' condition.
                dDate = goTradePeriodMgr.MakeTradeDate(oDP.Country, _
                  oDP.Exchange, goGlobals.OT_Now(), oDP.Periodicity, oDP.Compression)
            End If

            ' Each pass copies the pattern fields into the main focus list, each strategy's table
            ' and the "All Strategies" table.
            UpdateSymbolPatternStatsFL(oDP, "FocusList", sStatsTable, dDate, nStrength)

            ' Create or update the strategies pattern stats too.
            Dim nStrategy As Integer
            For nStrategy = 0 To goVote.NumStrategies - 1
                UpdateSymbolPatternStatsFL(oDP, "FocusList_" & goVote.Strategy(nStrategy), sStatsTable, dDate, nStrength)
            Next

            ' Update the All Strategies Pattern.
            UpdateSymbolPatternStatsFL(oDP, "FocusList_" & "All Strategies", sStatsTable, dDate, nStrength)
        Next

        goProcess.ProcessMajor = TL("Done Updating FocusList Table with Patterns")
    End Sub

    ' ---------------------------------------------------------------
    ' Copy the information in the pattern stats table into the
    ' focus list table.
    ' ---------------------------------------------------------------
    Private Sub UpdateSymbolPatternStatsFL(ByVal oDP As INSDP, ByVal sFLTable As String, ByVal sStatsTable As String, ByVal dDate As Date, ByVal nStr As enuPatternPower)

        Dim sSQL As String
        ' Table names are bracketed after SQLFixup because SQL identifiers cannot be passed as
        ' parameters.
        sFLTable = "[" & SQLFixup(sFLTable) & "]"
        sStatsTable = "[" & SQLFixup(sStatsTable) & "]"
        ' The columns written are the data source's timeframe prefix followed by PName, PAT, STR
        ' and PD.
        Dim sFieldPrefix As String = CPeriod.FieldPrefix(oDP.Periodicity, oDP.Compression)
        ' Run SQL statement.
        sSQL = "UPDATE " & sFLTable & " Inner Join " & sStatsTable & " " _
        & "ON " & sFLTable & ".[Symbol] = " & sStatsTable & ".[Symbol] " _
        & "AND " & sFLTable & ".[Country] = " & sStatsTable & ".[Country] " _
        & "AND " & sFLTable & ".[Type] = " & sStatsTable & ".[SymbolType] " _
        & "AND " & sFLTable & ".[ExchangeName] = " & sStatsTable & ".[Exchange] " _
        & "SET " _
        & sFLTable & ".[" & sFieldPrefix & "PName] = " & sStatsTable _
           & ".[PName], " _
        & sFLTable & ".[" & sFieldPrefix & "PAT] = " & sStatsTable _
           & ".[PAT], " _
        & sFLTable & ".[" & sFieldPrefix & "STR] = " & sStatsTable _
           & ".[STR], " _
        & sFLTable & ".[" & sFieldPrefix & "PD] = " & sStatsTable _
           & ".[PD] " _
        & "Where " _
        & sStatsTable & ".[Symbol] = '" & SQLFixup(oDP.Symbol) & "' AND " _
            & sStatsTable & ".[Country] = '" & SQLFixup(oDP.Country) & "' AND " _
            & sStatsTable & ".[Exchange] = '" & SQLFixup(oDP.Exchange) & "' AND " _
            & sStatsTable & ".[SymbolType] = " & CStr(CInt(oDP.SymbolType)) & " AND " _
            & sStatsTable & ".[Periodicity] = " & CStr(CInt(oDP.Periodicity)) & " AND " _
            & sStatsTable & ".[Compression] = " & CStr(CInt(oDP.Compression))

        ' Three conditions must hold: lab mode is on, pattern stats are on, and the strength lies
        ' strictly between none and PowerDT. Then only the row for dDate is copied.
        If goGlobals.LabModeBegin And goGlobals.LabModePatternStats _
            And nStr < enuPatternPower.PowerDT And nStr > 0 Then
            sSQL = sSQL & " AND " & sStatsTable & ".[Date] = #" _
                & DateFormatToUS(dDate) & "#"
        End If
        ' dbFailOnError makes DAO roll back and raise an error when any row fails.
        goGlobals.gdbProfile.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)
    End Sub


    ' ---------------------------------------------------------------
    ' Updates the pattern strength tables.  These tables are
    '  used to store, update, and determine the strength of patterns.
    ' ---------------------------------------------------------------
    Private Function UpdatePatternStrengh(ByVal oDP As COTDPBase, ByVal oCurPatternInfo As CPatternInfo, ByVal oPrevPatternInfo As CPatternInfo) As Boolean

        ' In addition to updating the related tables, we update
        ' the focus list info.
        Dim bUpdated As Boolean
        Dim bCheckedPatternStats As Boolean
        Dim nStrength As enuPatternPower = CType(goToolBars.TB.PatternPower, enuPatternPower)
        Dim nPS As enuPatternPower = CType(enuPatternPower._None + 1, enuPatternPower)
        ' The loop runs for each strength from the first after none through 5. When it reaches the
        ' toolbar strength, the focus list gets that strength's fields.
        Do
            If Not bCheckedPatternStats Then
                ' The pattern stats rows for this symbol are ensured once, before the first
                ' update.
                CheckPatternStatsSymbol(oDP)
                bCheckedPatternStats = True
            End If
            UpdatePatternStats(oDP, oCurPatternInfo, nPS)

            If nPS = nStrength Then
                UpdateSymbolPatternStats(oDP, nStrength)
                bUpdated = True
            End If
            UpdatePatternStrengh = True

            nPS = CType(CInt(nPS) + 1, enuPatternPower)
        Loop Until nPS > 5

        ' A toolbar strength outside that range, other than none, still updates the focus list
        ' after the rows are ensured.
        If Not (bUpdated) And Not (nStrength = enuPatternPower._None) Then
            If Not bCheckedPatternStats Then CheckPatternStatsSymbol(oDP)
            'Update the pattern fields in the FocusList
            UpdateSymbolPatternStats(oDP, nStrength)
            UpdatePatternStrengh = True
        End If

    End Function

    ' ---------------------------------------------------------------
    ' Based on the symbol, populate all the records in the pattern
    ' stats tables for the specified symbol.
    ' ---------------------------------------------------------------
    Private Sub CheckPatternStatsSymbol(ByVal oDP As INSDP)

        Dim nPower As enuPatternPower
        Dim oRS As Recordset
        Dim sSQL As String

        ' Every strength table from 0 through PowerPotentialC gets a row for this symbol and
        ' timeframe. A missing row starts with no strength and no direction.
        For nPower = 0 To enuPatternPower.PowerPotentialC

            ' Read in the previous record.  (Use the symbol)
            sSQL = "SELECT * From [" & SQLFixup("PatternStats" & CInt(nPower)) & "] " _
                & "Where [Symbol] = '" & SQLFixup(oDP.Symbol) & "' AND " _
                & "      [Country] = '" & SQLFixup(oDP.Country) & "' AND " _
                & "      [Exchange] = '" & SQLFixup(oDP.Exchange) & "' AND " _
                & "      [SymbolType] = " & CInt(oDP.SymbolType) & " AND " _
                & "      [Periodicity] = " & CInt(oDP.Periodicity) & " AND " _
                & "      [Compression] = " & CInt(oDP.Compression)

            oRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
            If oRS.EOF Then
                ' Add the missing record.
                oRS.AddNew()
                oRS.Fields("Symbol").Value = oDP.Symbol
                oRS.Fields("Country").Value = oDP.Country
                oRS.Fields("Exchange").Value = oDP.Exchange
                oRS.Fields("SymbolType").Value = oDP.SymbolType
                oRS.Fields("Periodicity").Value = oDP.Periodicity
                oRS.Fields("Compression").Value = oDP.Compression
                oRS.Fields("STR").Value = enuPatternPower._None
                oRS.Fields("PD").Value = enuPatternDirection._None
                oRS.Update()
            End If
            oRS.Close()
        Next nPower
    End Sub

#End Region

#Region " Notify Clients "

    ''' <summary>
    ''' For every client, calls the client notify change
    ''' Only called when symbol is done analyzing from every angle
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub NotifyClients() Implements IAnalyze.NotifyClients
        Try
            Dim cli As IOTAnalyzeNotify
            Dim oPeriod As CPeriod
            Dim nCtr As Integer

            ' Each client hears about every analyzed timeframe, and then the analyze server does.
            For Each cli In mcolNotify
                If Not cli Is Nothing Then

                    For nCtr = 0 To goVote.NumPeriods - 1
                        oPeriod = goVote.Period(nCtr)
                        If oPeriod.Analyze Then
                            cli.NotifyVote(CType(Me, IAnalyze), oPeriod.Periodicity, oPeriod.Compression)
                        End If
                    Next
                End If
            Next

            'notify analyze server that symbol is done
            With goAnalyzeServer
                For nCtr = 0 To goVote.NumPeriods - 1
                    oPeriod = goVote.Period(nCtr)
                    If oPeriod.Analyze Then
                        .NotifyVote(CType(Me, IAnalyze), oPeriod.Periodicity, oPeriod.Compression)
                    End If
                Next
            End With


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when each timeframe is complete
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <remarks></remarks>
    Public Sub NotifyClientsPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IAnalyze.NotifyClientsPC

        Try
            Dim cli As IOTAnalyzeNotify

            For Each cli In mcolNotify
                If Not cli Is Nothing Then

                    cli.NotifyVote(CType(Me, IAnalyze), nPeriodicity, nCompression)

                End If
            Next

            'notify analyze server that symbol is done
            With goAnalyzeServer
                .NotifyVote(CType(Me, IAnalyze), nPeriodicity, nCompression)
            End With

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region " Signals "

    Public Sub ResetOffset()
        Try
            Dim nCtr As Integer

            ' Clearing the signals too makes NeedToRunSignals and SignalsExists treat every
            ' timeframe as not yet run.
            For nCtr = 0 To mnPCCount - 1
                matPCS(nCtr).lOffset = 0
                matPCS(nCtr).oSignals = Nothing
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub ClearAllSignals()
        Try
            ' This leaves a one-slot array with a count of 0. PCRecord with bForceCreate reuses
            ' the slot.
            ReDim matPCS(0)
            mnPCCount = 0
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    'clear out all signals for a single timeframe
    Public Sub ClearTimeFrameSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Try
            Dim bFound As Boolean
            Dim nPC As Integer

            bFound = False

            If mnPCCount = 0 Then Exit Sub

            ' Once the match is found, every later record shifts down one place. The loop stops
            ' before the last index so nPC + 1 stays in range.
            For nPC = 0 To mnPCCount - 2
                If matPCS(nPC).nPeriodicity = nPeriodicity _
                  And matPCS(nPC).nCompression = nCompression Then
                    bFound = True
                End If
                If bFound Then
                    'remove this record
                    matPCS(nPC) = matPCS(nPC + 1)
                End If
            Next nPC

            'did we find it in the last record?
            If Not bFound And matPCS(nPC).nPeriodicity = nPeriodicity And _
            matPCS(nPC).nCompression = nCompression Then
                ' After the loop, nPC is the last index, so a match in the last record is caught
                ' here.
                bFound = True
            End If

            ' The array then shrinks by one. An empty table keeps one slot.
            If bFound Then
                mnPCCount = mnPCCount - 1
                If mnPCCount = 0 Then
                    ReDim Preserve matPCS(0)
                Else
                    ReDim Preserve matPCS(mnPCCount - 1)
                End If
            End If


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' ---------------------------------------------------------------
    ''' Record the backtest dates in the focus list table for this
    ''' symbol, so the backtest won't run again until needed.
    ''' ---------------------------------------------------------------
    Private Sub SaveAnalysisFields(ByRef tSettings As TypeAnalyzeSettings)
        Dim dTPDate As DateTime
        Dim nCtr As Integer
        Dim nPC As Integer
        Dim oPeriod As CPeriod

        moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
        ' All field writes sit between BeginUpdate and EndUpdate, so the helpers are called with
        ' bInitializeSymbol False.
        moSymbol.BeginUpdate()

        For nCtr = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(nCtr)

            If oPeriod.Analyze Then
                nPC = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
                If nPC >= 0 Then

                    ' The begin date comes from the stats that UpdateFL cached for this timeframe.
                    SetBTFieldsPC(oPeriod, matPCS(nPC).stats.dBTBeginDate, False)

                End If
            End If
        Next nCtr

        ' We must record the date we backtest so we won't
        ' run again.
        SetBTFields(True, tSettings.dBTRunDate, _
          CDate(IIf(tSettings.bFloatingBacktest, tSettings.dBTEndDate, _
          tSettings.dBTFixedEndDate)), False)
        ' The BTEnd written above is either the floating end date or the fixed one, depending on
        ' the setting.
        moSymbol.EndUpdate()

        ' These must be set before NeedToTest runs, so the check compares against this run and
        ' clears the out-of-date flag.
        mdBackTestDate = mdMarketDate
        mdUpdatedBackTest = tSettings.dBTRunDate

        ' Make sure Backtestoutofdate is set properly
        NeedToTest()

        ' Record the last backtest, when all is done.
        goProfileIni.SaveData("To Do List", "LastTestSystems Date", Now())

        ' The same key is written twice. The later value, the daily trade date for the current
        ' time, is what remains.
        dTPDate = goTradePeriodMgr.DefaultTP(enuPeriodicity.Daily, 1).MakeTradeDate(goGlobals.OT_Now())

        goProfileIni.SaveData("To Do List", "LastTestSystems Date", dTPDate)
    End Sub


    Private Sub SetBTFieldsPC(ByVal oPeriod As CPeriod, ByVal dBTBegin As Date, ByVal bInitializeSymbol As Boolean)

        If bInitializeSymbol Then
            moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            moSymbol.BeginUpdate()
        End If

        moSymbol.SetDate(oPeriod.FieldPrefix() & "BTStart", False, dBTBegin)

        If bInitializeSymbol Then
            moSymbol.EndUpdate()
        End If

    End Sub

    Private Sub SetBTFields(ByVal bSuccess As Boolean, ByVal dBTRunDate As Date, ByVal dBTEnd As Date, ByVal bInitializeSymbol As Boolean)

        If bInitializeSymbol Then
            moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            moSymbol.BeginUpdate()
        End If

        ' A failed run resets BTRunDate to 1/1/1998 and leaves BTEnd untouched.
        If bSuccess Then
            moSymbol.SetDate("BTRunDate", True, dBTRunDate)
            moSymbol.SetDate("BTEnd", True, dBTEnd)
        Else
            ' Will invalidate certain data like LPRF.
            moSymbol.SetDate("BTRunDate", False, #1/1/1998#)
        End If

        If bInitializeSymbol Then
            moSymbol.EndUpdate()
        End If
    End Sub
    ' ---------------------------------------------------------------
    ' Set the statistics gained from the backtest.
    ' ---------------------------------------------------------------
    Private Sub SetFieldsForSignals(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bReset As Boolean, _
      ByRef stats As TSTATS, ByVal qdMasterSignals As QueryDef)

        Dim bTestVote As Boolean

        Dim dUpdateTime As DateTime
        Dim nCtr As Integer
        Dim nIndex As Integer
        Dim nMaskedSig As Integer
        Dim qdSignalStats As QueryDef

        Dim sSQL As String
        Try
            If moData Is Nothing = True Then
                Exit Sub
            End If

            ' An empty strategy name writes the symbol's own row. Any other name writes that
            ' strategy's focus-list table.
            bTestVote = Len(sStrategy) = 0

            If bTestVote Then   ' Just update the table with the symbol info, not some column.
                ' In end-of-day profiles, the daily timeframe also refreshes the symbol's price
                ' data.
                If goProfile.ProfileMode = enuProfileMode.EndOfDay _
                And nPeriodicity = enuPeriodicity.Daily Then
                    moData.UpdateSymbolPriceData(moSymbol)
                End If
            Else
                ' Tag=Tag changes nothing. The statement only reports through RecordsAffected
                ' whether the row exists. A missing row is inserted so the later parameterized
                ' update finds it.
                sSQL = "UPDATE [FocusList_" & sStrategy & "] " _
                    & "SET Tag=Tag WHERE " & "Symbol='" & SQLFixup(msSymbol) & "' " _
                    & "AND Country='" & SQLFixup(msCountry) & "' AND " _
                    & "ExchangeName='" & SQLFixup(msExchange) & "' AND " _
                    & "Type=" & CInt(mnSymbolType)

                goGlobals.gdbProfile.Execute(sSQL)

                'Did the input record exist for the strategy or all strategies case? Create it.
                If goGlobals.gdbProfile.RecordsAffected = 0 Then

                    ' Create the record.
                    sSQL = "INSERT INTO [FocusList_" & sStrategy & "] " _
                        & "(Symbol, Country, ExchangeName, Type) VALUES ('" _
                        & SQLFixup(msSymbol) & "', '" & SQLFixup(msCountry) & "', '" _
                        & SQLFixup(msExchange) & "', " & CInt(mnSymbolType) & ")"

                    goGlobals.gdbProfile.Execute(sSQL)
                End If
            End If

            ' A masked value of -99 leaves strategy, ADV and bars empty below.
            nMaskedSig = MaskSignal(stats.sig, CInt(stats.DaysInSig))


            If Not qdMasterSignals Is Nothing Then
                qdMasterSignals.Parameters("par" & sStrategy).Value = IIf(bReset, DBNull.Value, nMaskedSig)
            End If

            qdSignalStats = goProfile.Get_SignalStatQuery(sStrategy, nPeriodicity, nCompression)
            If qdSignalStats Is Nothing Then Exit Sub

            ' nCtr records how far parameter setup got. The Catch block logs it, and dumps the
            ' query when it is above 0.
            nCtr = 1

            'Set the sql query variables

            If stats.sig <> 0 Then
                If nMaskedSig <> -99 Then
                    qdSignalStats.Parameters("parSTRATEGY").Value = stats.sStrategy
                Else
                    qdSignalStats.Parameters("parSTRATEGY").Value = ""
                End If
            Else
                qdSignalStats.Parameters("parSTRATEGY").Value = ""
            End If

            nCtr = 2

            ' With bReset, every statistic is written as Null.
            qdSignalStats.Parameters("parSIGTYPE").Value = IIf(bReset, DBNull.Value, stats.SigType)

            If nMaskedSig <> -99 Then
                qdSignalStats.Parameters("parADV").Value = IIf(bReset, DBNull.Value, stats.adv)
                qdSignalStats.Parameters("parBARS").Value = IIf(bReset, DBNull.Value, stats.DaysInSig)
            Else
                qdSignalStats.Parameters("parADV").Value = DBNull.Value
                qdSignalStats.Parameters("parBARS").Value = DBNull.Value
            End If

            ' Group signal of best strategy.
            qdSignalStats.Parameters("parSIG").Value = IIf(bReset, DBNull.Value, nMaskedSig)

            ' Group index symbols store their own group signal. Other types repeat the masked
            ' signal.
            If mnSymbolType = enuSymbolType.GroupIndex _
              Or mnSymbolType = enuSymbolType.GroupWithChildren Then
                qdSignalStats.Parameters("parGSIG").Value = IIf(bReset, DBNull.Value, MaskSignal(stats.lGSig, CInt(stats.DaysInSig)))
            Else
                qdSignalStats.Parameters("parGSIG").Value = IIf(bReset, DBNull.Value, nMaskedSig)
            End If
            qdSignalStats.Parameters("parGSigCount").Value = IIf(bReset, DBNull.Value, stats.fGSigCount)

            nCtr = 3

            qdSignalStats.Parameters("parBTHR").Value = IIf(bReset, DBNull.Value, stats.bthr)
            qdSignalStats.Parameters("parBTAPR").Value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.btapr))

            'Percent (%) (profitability percent) (test)
            qdSignalStats.Parameters("parBTPROFPCT").Value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.btnp))

            qdSignalStats.Parameters("parBTNL").Value = IIf(bReset, DBNull.Value, stats.btnl)
            qdSignalStats.Parameters("parBTNS").Value = IIf(bReset, DBNull.Value, stats.btns)
            qdSignalStats.Parameters("parBTNT").Value = IIf(bReset, DBNull.Value, stats.btnt)
            qdSignalStats.Parameters("parBTPL").Value = IIf(bReset, DBNull.Value, stats.btpl)
            qdSignalStats.Parameters("parBTPS").Value = IIf(bReset, DBNull.Value, stats.btps)
            qdSignalStats.Parameters("parBTPT").Value = IIf(bReset, DBNull.Value, stats.btpt)
            qdSignalStats.Parameters("parBTZS").Value = IIf(bReset, DBNull.Value, stats.btzs)
            qdSignalStats.Parameters("parBTTDAYS").Value = IIf(bReset, DBNull.Value, stats.bttdays)

            nCtr = 4

            qdSignalStats.Parameters("parFTHR").Value = IIf(bReset, DBNull.Value, stats.fthr)
            qdSignalStats.Parameters("parFTAPR").Value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.ftapr))

            qdSignalStats.Parameters("parFTPROFPCT").Value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.ftnp))

            qdSignalStats.Parameters("parFTNL").Value = IIf(bReset, DBNull.Value, stats.ftnl)
            qdSignalStats.Parameters("parFTNS").Value = IIf(bReset, DBNull.Value, stats.ftns)
            qdSignalStats.Parameters("parFTNT").Value = IIf(bReset, DBNull.Value, stats.ftnt)
            qdSignalStats.Parameters("parFTPL").Value = IIf(bReset, DBNull.Value, stats.ftpl)
            qdSignalStats.Parameters("parFTPS").Value = IIf(bReset, DBNull.Value, stats.ftps)
            qdSignalStats.Parameters("parFTPT").Value = IIf(bReset, DBNull.Value, stats.ftpt)
            qdSignalStats.Parameters("parFTZS").Value = IIf(bReset, DBNull.Value, stats.ftzs)
            qdSignalStats.Parameters("parFTTDAYS").Value = IIf(bReset, DBNull.Value, stats.fttdays)

            nCtr = 5

            qdSignalStats.Parameters("parADVISORCUTOFF").Value = IIf(bReset, DBNull.Value, stats.nAdvCutoff)
            qdSignalStats.Parameters("parATR").Value = IIf(bReset, DBNull.Value, stats.fATR)
            qdSignalStats.Parameters("parBPY").Value = IIf(bReset, DBNull.Value, stats.BarsPerYear)

            nCtr = 6

            ' End-of-day profiles clear the pattern fields here.
            If goProfile.IsEODProfile Then
                qdSignalStats.Parameters("parPAT").Value = ""
                qdSignalStats.Parameters("parPNAME").Value = ""
                qdSignalStats.Parameters("parSTR").Value = enuPatternPower._None
                qdSignalStats.Parameters("parPD").Value = enuPatternDirection._None
            End If

            nCtr = 7
            dUpdateTime = Now()
            qdSignalStats.Parameters("parSIGRUNDATE").Value = dUpdateTime
            qdSignalStats.Parameters("parSYMBOL").Value = msSymbol
            qdSignalStats.Parameters("parCOUNTRY").Value = msCountry
            qdSignalStats.Parameters("parEXCHANGE").Value = msExchange
            qdSignalStats.Parameters("parSYMBOLTYPE").Value = mnSymbolType

            nCtr = 8

            qdSignalStats.Execute(RecordsetOptionEnum.dbFailOnError)

            ' After were are done with the update, let the other modules
            ' know.
            If bTestVote Then

                nCtr = 9

                'Remember the previous signal so we can notify the client
                nIndex = PCRecord(nPeriodicity, nCompression, False)
                ' Only the symbol row shifts the current signal to the previous one.
                ' PreviousSignal and CurrentSignal therefore follow the best strategy.
                If nIndex >= 0 Then
                    matPCS(nIndex).nPreviousSignal = matPCS(nIndex).nCurrentSignal
                    ' Set the last calculated signal
                    matPCS(nIndex).nCurrentSignal = nMaskedSig
                End If

                goOTProcessCallback.frmFocusListUpdateSymbolFilter(msSymbol, msCountry, msExchange, mnSymbolType)

                'remember datetime for refresh when live data is coming in for signals
                goOTProcessCallback.frmFocusListDateOfSignals(dUpdateTime)
            End If

        Catch ex As Exception
            Log("SetFieldsForSignals Label: " & CStr(nCtr))
            ' When the failure happened during parameter setup, the SQL and every parameter are
            ' logged before the error is rethrown. Signals in memory are kept.
            If nCtr > 0 Then
                Log(qdSignalStats.SQL)
                Log("NumParam: " & CStr(qdSignalStats.Parameters.Count))
                For nCtr = 0 To qdSignalStats.Parameters.Count - 1
                    Log("Param " & nCtr & ": " _
                        & qdSignalStats.Parameters(nCtr).Name _
                        & "; " & CStr(qdSignalStats.Parameters(nCtr).Type) _
                        & "; " & Convert.ToString(qdSignalStats.Parameters(nCtr).Value) _
                        & "; " & qdSignalStats.Parameters(nCtr).Direction.ToString())
                Next
            End If
            ' Don't reset the signals when you run into a database error of some kind.

            'Note, the function that calls this backtest checks directly for the
            'condition where the formula is not loaded or the function fails.
            Throw New CException(ex.Message, ex)
        End Try
    End Sub

    ' --------------------------------------------------------------
    ' Reset the signal fields of all strategies and timeframes
    ' ----------------------------------------------------------------
    Private Sub ResetFields()

        Dim asStrategies() As String
        Dim nCtr As Integer
        Dim nPC As Integer
        Dim nTotalStrategies As Integer
        Dim oPeriod As CPeriod
        Dim stats As TSTATS

        ' Null is written to the symbol row, "All Strategies" and every strategy, for every
        ' timeframe, analyzed or not.
        nTotalStrategies = goVote.GetStrategyNames(asStrategies)

        For nPC = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(nPC)
            SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, True, stats, Nothing)
            ' Do All Strategies, default query
            SetFieldsForSignals("All Strategies", oPeriod.Periodicity, oPeriod.Compression, True, stats, Nothing)
            ' Reset fields of strategies
            For nCtr = 0 To nTotalStrategies - 1
                SetFieldsForSignals(asStrategies(nCtr), oPeriod.Periodicity, oPeriod.Compression, True, stats, Nothing)
            Next nCtr
        Next

        ' reset these stats in memory
        For nCtr = 0 To mnPCCount - 1
            ' The cached stats become all-zero, whereas Initialize starts adv at -1.
            matPCS(nCtr).stats = stats
            matPCS(nCtr).colStats = New SortedList(Of String, TSTATS)
        Next

    End Sub

    Public Function PreviousSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Try
            Dim nIndex As Integer

            nIndex = PCRecord(nPeriodicity, nCompression, False)

            If nIndex >= 0 Then
                PreviousSignal = matPCS(nIndex).nPreviousSignal
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

    Public Function CurrentSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Try
            Dim nIndex As Integer

            nIndex = PCRecord(nPeriodicity, nCompression, False)

            If nIndex >= 0 Then
                CurrentSignal = matPCS(nIndex).nCurrentSignal
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

#End Region

#Region " Housekeeping "

#Region " Notify Change "

    ' ---------------------------------------------------------------
    ' Allows the data to notify when it changes.
    '
    ' When the data load is done, the analysis is run.
    ' When the source mode changes, the analyzer is reinitialized.
    ' ---------------------------------------------------------------
    Private Sub OnNotifyChange(ByVal oData As CRTData, _
            ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Select Case nMessage

            Case enuDataChangedType.NewDataArrived

            Case enuDataChangedType.LoadFailed

            Case enuDataChangedType.Loading

            Case enuDataChangedType.DataLoadDone
                ' A finished load runs the analysis without forcing, and with group statistics.
                Call RunAnalysis(False, False, enuNeuralNetworkPass._None, True)


            Case enuDataChangedType.NewSourceMode
                Initialize()
                'Reset update of backtest, because it could be old now..as if we never ran backtest
                If goProfile.ProfileMode = enuProfileMode.Simulation Then
                    ' In Simulation, the last backtest time goes back to 1/1/1998. The change
                    ' check then sees any later profile change and marks the backtest out of date.
                    mdUpdatedBackTest = #1/1/1998#
                    NeedToTest()
                End If

        End Select
    End Sub

#End Region

    'Free the memory that the module is holding
    Private Sub FreeStorage()
        Dim cli As IOTAnalyzeNotify

        ' Clients are told that everything changed before the table is cleared.
        For Each cli In mcolNotify
            If Not cli Is Nothing Then
                cli.NotifyChange(CType(Me, IAnalyze), IOTAnalyzeNotify.enuAnalysisChangedType.eAll, _
                  enuPeriodicity._None, 0)
            End If
        Next

        'Remove any preallocated arrays, set the count to 0
        ReDim matPCS(0)
        mnPCCount = 0
    End Sub
#End Region

#Region " Constructor "


    ''' <summary>
    ''' Frees the storage and the data object of the analyzer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Destroy()
        Try
            FreeStorage()

            'Free the reference to the datasource
            ReleaseDataObject()

            ' A new empty collection keeps AddReference usable after Destroy. Dispose sets it to
            ' Nothing afterwards.
            mcolNotify = New Collection

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the data and marketdate
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub InitForSymbol()
        Initialize()
    End Sub

    ''' <summary>
    ''' Sets all the members to their default values
    ''' </summary>
    ''' <remarks></remarks>
    Private Function Initialize() As Boolean
        Dim nCtr As Integer
        Dim oPeriod As CPeriod

        ' Re-entrant calls return True at once. PCRecord uses that result so it does not rebuild
        ' the table it is being called from. FreeStorage notifies clients, and those clients can
        ' call back into this object.
        If mbInitializing Then
            Return True
        End If

        Try
            'Set starting conditions
            mbInitializing = True

            'Call the free storage.
            'Note- if this is called twice in a row, it will do nothing the second time.
            If mbDataInitialized Then
                ' FreeStorage runs only after the first initialization, so the first call sends no
                ' eAll notification to clients.
                FreeStorage()
            End If

            mbDataInitialized = True

            'Get database values
            mdBackTestDate = goAnalyzeServer.GetDateField("BTRunDate", msSymbol, #1/1/1998#)
            If mdBackTestDate > Now() Then
                mdBackTestDate = #1/1/1998#
            End If
            mdUpdatedBackTest = mdBackTestDate
            mdDateBTEnd = goAnalyzeServer.GetDateField("BTEnd", msSymbol, #1/1/1998#)
            If mdDateBTEnd > Now() Then
                mdDateBTEnd = #1/1/1998#
            End If
            ' These start high so the first analyzed period always replaces them. If no period has
            ' Analyze set, they keep these values.
            mnMinPeriodicity = CType(99, enuPeriodicity)
            mnMinCompression = 999
            ReDim matPCS(goVote.NumPeriods - 1)
            mnPCCount = 0

            For nCtr = 0 To goVote.NumPeriods - 1

                oPeriod = goVote.Period(nCtr)
                ' This keeps the smallest analyzed timeframe: the lowest periodicity, then the
                ' lowest compression within it. For example, if compressions 1 and 5 of one
                ' periodicity are both analyzed, 1 wins.
                If oPeriod.Analyze AndAlso (oPeriod.Periodicity < mnMinPeriodicity Or _
                    (oPeriod.Periodicity = mnMinPeriodicity And oPeriod.Compression <= mnMinCompression)) Then

                    mnMinPeriodicity = oPeriod.Periodicity
                    mnMinCompression = oPeriod.Compression
                End If

                ' Every period gets a record, analyzed or not, so lookups for non-analyzed
                ' timeframes still find an index. The stats start with adv at -1, unlike the
                ' all-zero stats that ResetFields writes.
                With matPCS(mnPCCount)
                    .nPeriodicity = oPeriod.Periodicity
                    .nCompression = oPeriod.Compression
                    .colStats = New SortedList(Of String, TSTATS)
                    .stats.adv = -1
                End With
                mnPCCount = mnPCCount + 1
            Next

        Finally
            mbInitializing = False
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Find a record in the periodicity/compression array
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <param name="bForceCreate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PCRecord(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bForceCreate As Boolean) As Integer
        Dim nCtr As Integer
        Dim oPeriod As CPeriod = Nothing

        ' A change in profile data rebuilds the timeframe table first. Initialize returns True
        ' only when it is already running. A lookup made during re-initialization therefore gets
        ' -2, and every caller treats that as "not found" because they all test for a negative
        ' index.
        If Not mdUpdatedData = goProfile.ChangedData Then
            If Initialize() Then
                Return -2
            Else
                mdUpdatedData = goProfile.ChangedData
            End If
        End If

        ' A timeframe that is not in the voting setup returns -1 even when a record for it exists.
        oPeriod = goVote.Period(nPeriodicity, nCompression)
        If oPeriod Is Nothing Then
            Return -1
        End If

        For nCtr = 0 To mnPCCount - 1
            If nPeriodicity = matPCS(nCtr).nPeriodicity And nCompression = matPCS(nCtr).nCompression Then
                'we found the record
                Return nCtr
            End If
        Next


        'Didn't find it - should we create the record?
        '  either way, return a -1 value for the record not present
        If Not bForceCreate Then
            Return -1
        End If

        ' With bForceCreate, the array grows by one slot only when it is full. ClearAllSignals and
        ' FreeStorage leave one unused slot, and that slot is reused here.
        If mnPCCount > UBound(matPCS) Then
            ReDim Preserve matPCS(mnPCCount)
        End If

        nCtr = mnPCCount
        mnPCCount = mnPCCount + 1

        With matPCS(nCtr)
            .nPeriodicity = nPeriodicity
            .nCompression = nCompression
            .colStats = New SortedList(Of String, TSTATS)
            .stats.adv = -1
        End With


        Return nCtr
    End Function

#End Region
#Region " Save Orders "

    ''' <summary>
    ''' Save orders and posittions for the specified time period
    ''' </summary>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    ''' <param name="tSettings"></param>
    ''' <remarks></remarks>
    Public Sub SaveOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings)
        Try
            Dim nCtr1 As Integer
            Dim nCtr2 As Integer
            Dim oDP As COTDPBase
            Dim oSignals As INSVotingSignals

            goProcess.ProcessMajor = TL("Saving order's data...")

            'Save the closed and open positions to a file for reports
            For nCtr1 = 0 To mnPCCount - 1
                If (nPeriodicity = -1 Or (matPCS(nCtr1).nPeriodicity = nPeriodicity _
                  And matPCS(nCtr1).nCompression = nCompression)) _
                  AndAlso (matPCS(nCtr1).oSignals Is Nothing = False) Then
                    oDP = moData.DPObject(matPCS(nCtr1).nPeriodicity, matPCS(nCtr1).nCompression)
                    If Not oDP Is Nothing Then
                        matPCS(nCtr1).oSignals.SaveOrders(oDP, goProfile.Name, matPCS(nCtr1).nPeriodicity, matPCS(nCtr1).nCompression, tSettings)
                        For nCtr2 = 0 To matPCS(nCtr1).oSignals.NumChildSignals() - 1
                            oSignals = matPCS(nCtr1).oSignals.ChildSignals(nCtr2)
                            oSignals.SaveOrders(oDP, goProfile.Name, matPCS(nCtr1).nPeriodicity, matPCS(nCtr1).nCompression, tSettings)
                        Next nCtr2
                    End If
                End If
            Next nCtr1

            goProcess.ProcessMajor = TL("")

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region " Helper Functions "

    Private Function EqualStatsFL(ByRef tStats1 As TSTATS, ByRef tStats2 As TSTATS) As Boolean
        Dim bResult As Boolean = False
        Return bResult
    End Function


    Private Function EqualPatternsFL(ByVal oPatternInfo1 As CPatternInfo, ByVal oPatternInfo2 As CPatternInfo, ByVal nStrength As enuPatternPower) As Boolean
        Dim bResult As Boolean
        ' Two missing pattern infos count as equal. One missing counts as different.
        If oPatternInfo1 Is Nothing Or oPatternInfo2 Is Nothing Then
            bResult = oPatternInfo1 Is Nothing And oPatternInfo2 Is Nothing
        ElseIf oPatternInfo1.FinalStrength(nStrength) = oPatternInfo2.FinalStrength(nStrength) Then
            If oPatternInfo1.FinalPattern(nStrength) = oPatternInfo2.FinalPattern(nStrength) _
             AndAlso oPatternInfo1.FinalShortName(nStrength) = oPatternInfo2.FinalShortName(nStrength) _
             AndAlso oPatternInfo1.FinalDirection(nStrength) = oPatternInfo2.FinalDirection(nStrength) Then
                bResult = True
            End If
        End If
        Return bResult
    End Function
#End Region

#Region " Voting Engine Notifiers "

    ''' <summary>
    ''' Update the checkanalysis stats and notify clients
    ''' if a new bar was added to data
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckAnalyzeStatus(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Try
            Dim nCtr As Integer

            If moData Is Nothing Then Exit Sub

            For nCtr = 0 To mnPCCount - 1
                ' A periodicity of -1 selects every timeframe. Only timeframes that have signals
                ' are considered.
                If (nPeriodicity = -1 Or (matPCS(nCtr).nPeriodicity = nPeriodicity _
                  And matPCS(nCtr).nCompression = nCompression)) _
                  AndAlso (matPCS(nCtr).oSignals Is Nothing = False) Then

                    ' If new data, we must wait till this bar is completed before
                    ' the analysis is queued.
                    If moData.MustNotifyPriorBarCompletion(-1, matPCS(nCtr).nPeriodicity, _
                        matPCS(nCtr).nCompression) Then
                        ' Recording the completion after queuing keeps the same bar from being
                        ' queued again.
                        goOTProcessCallback.QueueAnalysis(DirectCast(Me, IAnalyze), matPCS(nCtr).nPeriodicity, matPCS(nCtr).nCompression)
                        moData.SetPriorBarCompletionStats(-1, matPCS(nCtr).nPeriodicity, matPCS(nCtr).nCompression)
                    End If

                End If
            Next nCtr

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub ResetPatternStats(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Try
            Dim nCtr As Integer

            If moData Is Nothing Then Exit Sub

            For nCtr = 0 To mnPCCount - 1
                If nPeriodicity = -1 Or (matPCS(nCtr).nPeriodicity = nPeriodicity _
                  And matPCS(nCtr).nCompression = nCompression) Then

                    matPCS(nCtr).oPatternInfo = Nothing

                End If
            Next nCtr

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns if all loaded periodicities have
    ''' found their signals
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SignalsExists() As Boolean

        Try
            Dim nCtr As Integer
            Dim nPC As Integer
            Dim oPeriod As CPeriod

            For nCtr = 0 To goVote.NumPeriods - 1
                oPeriod = goVote.Period(nCtr)
                If oPeriod.Analyze Then
                    ' The result is False as soon as one analyzed timeframe has no record or no
                    ' signals.
                    nPC = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
                    If nPC < 0 Then
                        Return False
                    ElseIf matPCS(nPC).oSignals Is Nothing Then
                        Return False
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets up the analyzer to load signals
    ''' </summary>
    ''' <param name="oData">the data object to use</param>
    ''' <returns>true if the signals can be loaded</returns>
    ''' <remarks></remarks>
    Public Function LoadSignals(ByVal oData As CRTData) As Boolean
        Try

            Dim nCtr As Integer
            Dim nPC As Integer
            Dim oPeriod As CPeriod
            Dim oResult As CVotingResultBase

            oResult = goVote.GetResult(msSymbol, msCountry, msExchange, mnSymbolType)

            For nCtr = 0 To goVote.NumPeriods - 1
                oPeriod = goVote.Period(nCtr)
                If oPeriod.Analyze Then
                    nPC = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
                    If nPC < 0 Then
                        Return False
                    ElseIf matPCS(nPC).oSignals Is Nothing Then
                        ' Loading stops at the first timeframe that cannot be loaded. Signals
                        ' loaded before it stay in place.
                        If Not LoadVoteLine(nPC, oData, oResult) Then
                            Return False
                        End If
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function


#End Region

#Region "Label Mode"


    Private Function ConvertSingleToInteger(ByVal fValue As Single) As Integer

        Const nMinShort As Integer = Integer.MinValue
        Const nMaxShort As Integer = Integer.MaxValue

        ' Values outside the Integer range clamp to its limits. Example: 3.0E+10 gives
        ' Integer.MaxValue. CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        If fValue >= nMinShort And fValue <= nMaxShort Then
            ConvertSingleToInteger = CInt(fValue)
        Else
            If fValue > nMaxShort Then
                ConvertSingleToInteger = nMaxShort
            Else
                ConvertSingleToInteger = nMinShort
            End If
        End If
    End Function

    ' ---------------------------------------------------------------
    ' Dump the signals information into a database for debugging or
    '  auditing.
    ' ---------------------------------------------------------------
    Private Sub DumpLabSignals(ByVal oAnalyze As CAnalyze, ByVal oDP As COTDPBase, _
      ByVal oTP As INSTradePeriodPC, ByVal oSignals As INSVotingSignals, ByRef tSettings As TypeAnalyzeSettings, ByVal sStrategy As String, _
      ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oPatternInfo As CPatternInfo)

        Dim dStartDate As DateTime
        Dim dEndDate As Date
        Dim nRec As Integer
        Dim nSig As Integer
        Dim nSigType As Integer
        Dim oINSDP As INSDP
        Dim oStats As TSTATS
        Dim fPrevClose As Single
        Dim sPrevStrategy As String
        Dim sSQL As String
        If Not goGlobals.LabmodeDump Then Exit Sub

        goProcess.ProcessMajor = TL("%1: Saving Labmode signals: %2", oAnalyze.Symbol, IIf(Len(sStrategy) = 0, "All Strategies", sStrategy))

        oINSDP = oDP

        ' Earlier rows for this symbol, timeframe and strategy are deleted first, so a rerun
        ' replaces them.
        sSQL = "DELETE FROM LabSignalsEx WHERE Symbol='" & SQLFixup(oAnalyze.Symbol) & "' " _
                & "AND Country='" & SQLFixup(oAnalyze.Country) & "' AND " _
                & "ExchangeName='" & SQLFixup(oAnalyze.Exchange) & "' AND " _
                & "Type=" & CInt(oAnalyze.SymbolType) & " AND " _
                & "Periodicity=" & CInt(nPeriodicity) & " AND " _
                & "Compression=" & CInt(nCompression) & " AND " _
                & "Strategy='" & SQLFixup(sStrategy) & "'"

        goGlobals.gdbProfile.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)

        ' With a floating backtest, the dump covers the period from the backtest end to the lab
        ' data end. Otherwise it covers the lab start to the backtest end.
        If tSettings.bFloatingBacktest Then
            dStartDate = tSettings.dBTEndDate
            dEndDate = goGlobals.LabModeEndDataDate
        Else
            dStartDate = goGlobals.LabModeStartDate
            dEndDate = tSettings.dBTEndDate
        End If

        ' The loop steps by trade date and skips dates with no record. The end date itself is
        ' excluded.
        Do While dStartDate < dEndDate
            nRec = oDP.FindRecordByDate(dStartDate)
            If nRec >= 0 Then
                ' On the first record, fPrevClose keeps its previous value, which is 0 at the
                ' start.
                If nRec > 0 Then
                    fPrevClose = oDP.Close(nRec - 1)
                End If
                oSignals.SignalStatistics(oDP, nPeriodicity, nCompression, dStartDate, False, oStats)
                nSig = MaskSignal(oStats.sig, CInt(oStats.DaysInSig))
                ' Masked values -99 and -10 store an empty strategy. Otherwise the strategy comes
                ' from the stats, or from this row's strategy when the stats name is empty.
                If nSig <> -99 And nSig <> -10 Then
                    If Len(oStats.sStrategy) = 0 Then
                        sPrevStrategy = sStrategy
                    Else
                        sPrevStrategy = oStats.sStrategy
                    End If
                Else
                    sPrevStrategy = ""
                End If
                nSigType = oStats.SigType
                sSQL = "INSERT INTO LabSignalsEx (Symbol, Country, ExchangeName, Type, " _
                        & "[Date], Periodicity, Compression, Strategy, Signal, " _
                        & "SigType, Adv, Bars, StrategySignal, Open, High, Low, " _
                        & "Close, Volume, PrevClose, ATR) VALUES " _
                        & "('" & SQLFixup(oAnalyze.Symbol) & "', '" _
                        & SQLFixup(oAnalyze.Country) & "', '" & SQLFixup(oAnalyze.Exchange) & "', " _
                        & CInt(oAnalyze.SymbolType) & ", #" & DateFormatToUS(dStartDate) & "#, " _
                        & CInt(nPeriodicity) & ", " & CInt(nCompression) & ", '" _
                        & SQLFixup(sStrategy) & "', " & nSig & ", " & nSigType & ", " _
                        & CStr(CInt(oStats.adv)) & ", " & CStr(CInt(oStats.DaysInSig)) & ", '" _
                        & SQLFixup(sPrevStrategy) & "', " & NumericToUS(oDP.Open(nRec)) _
                        & ", " & NumericToUS(oDP.High(nRec)) _
                        & ", " & NumericToUS(oDP.Low(nRec)) _
                        & ", " & NumericToUS(oDP.Close(nRec)) _
                        & ", " & NumericToUS(oDP.Volume(nRec)) _
                        & ", " & NumericToUS(fPrevClose) _
                        & ", " & NumericToUS(oINSDP.ATR(nRec)) _
                        & ")"
                goGlobals.gdbProfile.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)
            End If
            dStartDate = oTP.NextTradeDate(dStartDate)
        Loop
    End Sub


    Private Function LoadVoteLine(ByVal nPCIndex As Integer, ByVal oData As CRTData, ByVal oResult As CVotingResultBase) As Boolean
        'Determines if we can load the voteline data from disk
        'and stores it in this object

        Dim oBar As TypeBarInfo
        Dim oBarDisk As TypeBarInfo

        If oData Is Nothing Then
            Return False
        End If

        Dim oDP As CNSDPBase
        oDP = oData.DPObject(matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression)
        If oDP Is Nothing Then
            Return False
        End If

        If oDP.NumRec = 0 Then
            Return False
        End If

        'Load vote line data
        Dim Buffer() As Byte
        Buffer = oResult.LoadBinary(matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression, "_VoteLine")
        If Buffer Is Nothing Then
            Return False
        End If

        Dim ms As New IO.MemoryStream(Buffer)
        Dim br As New IO.BinaryReader(ms)
        Dim nNumRec As Integer

        ' The layout is the record count (Int32), then the last bar, then the signals, in the
        ' order SaveVoteLine writes them.
        Try
            'Read in
            nNumRec = br.ReadInt32()

            ' We should have the same data length on the voting file vs the datasource.
            ' Otherwise, the data is corrupt.
            If nNumRec <> oDP.NumRec Then
                Return False
            End If

            'Copy the latest bar from the datasource
            oBar.dDate = oDP.Date(oDP.NumRec - 1)
            oBar.tQuote.fOpen = oDP.Open(oDP.NumRec - 1)
            oBar.tQuote.fHigh = oDP.High(oDP.NumRec - 1)
            oBar.tQuote.fLow = oDP.Low(oDP.NumRec - 1)
            oBar.tQuote.fClose = oDP.Close(oDP.NumRec - 1)
            oBar.tQuote.fVolume = oDP.Volume(oDP.NumRec - 1)
            oBar.tQuote.fOpenInt = oDP.OpenInt(oDP.NumRec - 1)

            oBarDisk.FromBinary(br)

            'Must match to the last stored information
            If oBar.CompareTo(oBarDisk, True) <> 0 Then
                ' A changed last bar, such as an updated close, rejects the file, and the signals
                ' must be rebuilt by analysis.
                Return False
            End If

            'Read in the signals
            matPCS(nPCIndex).oSignals = goVote.GetSignals(br)

            Return True
        Finally
            ' Closing the reader also closes the memory stream, on every return path.
            br.Close()
        End Try
    End Function

    Private Sub SaveVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        'Save the voteline data for the timeframe

        Dim nIndex As Integer
        nIndex = PCRecord(nPeriodicity, nCompression, False)
        If nIndex < 0 Then
            Return
        End If

        If matPCS(nIndex).oSignals Is Nothing Then
            Exit Sub
        End If

        If moData Is Nothing Then
            Return
        End If

        Dim oDP As CNSDPBase
        oDP = moData.DPObject(nPeriodicity, nCompression)
        If oDP Is Nothing Then
            Return
        End If

        If oDP.NumRec = 0 Then
            Return
        End If

        Dim stream As New MemoryStream
        Dim oResult As CVotingResultBase
        Dim bw As New BinaryWriter(stream)
        Dim oVoteLine As TypeBarInfo

        ' The count and last bar come first so LoadVoteLine can reject a file that no longer
        ' matches the data.
        bw.Write(oDP.NumRec)

        'Save the last bar so the voteline can be validated on load
        If oDP.NumRec > 0 Then
            oVoteLine.dDate = oDP.Date(oDP.NumRec - 1)
            oVoteLine.tQuote.fOpen = oDP.Open(oDP.NumRec - 1)
            oVoteLine.tQuote.fHigh = oDP.High(oDP.NumRec - 1)
            oVoteLine.tQuote.fLow = oDP.Low(oDP.NumRec - 1)
            oVoteLine.tQuote.fClose = oDP.Close(oDP.NumRec - 1)
            oVoteLine.tQuote.fVolume = oDP.Volume(oDP.NumRec - 1)
            oVoteLine.tQuote.fOpenInt = oDP.OpenInt(oDP.NumRec - 1)
        End If

        oVoteLine.ToBinary(bw)


        ' Synchronize the timebar with the signal time series.
        matPCS(nIndex).oSignals.ToBinary(bw, True, False, False, False, False, 1)

        oResult = goVote.GetResult(msSymbol, msCountry, msExchange, mnSymbolType)
        ' The buffer is handed over before the writer is closed, because closing the writer also
        ' closes the stream.
        oResult.SaveBinary(nPeriodicity, nCompression, "_VoteLine", stream.GetBuffer)

        bw.Close()

    End Sub


#End Region

End Class
