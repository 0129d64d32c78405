' Defines how an analysis run selects its strategies, and the settings record that
' IWorld.GetAnalyzeSettings fills through its ByRef argument. The record covers market and
' statistics dates, backtest and forward-test windows, commissions, optimisation flags and the
' strategy selection.
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("092791A9-82FF-4608-B352-D07C356775ED")>
Public Enum enuAnalyzedStrategies
    enuNone = 0
    enuAll = 1
    enuSpecified = 2
    ' Further names that callers use (added for the callers; see albetix notes).
    AllStrategies = enuAll
    NoStrategies = enuNone
    ''' <summary>
    ''' STRATSB_ACTIVEONLY = 5 is the only value here not shared with an enu name; every other extra
    ''' name reuses 0, 1 or 2, so a test against AllStrategies also matches enuAll.
    ''' </summary>
    STRATSB_ACTIVEONLY = 5
    SelectedStrategies = enuSpecified
    _AllStrategies = enuAll
    _NoStrategies = enuNone
    _SpecifiedStrategies = enuSpecified
End Enum

<Guid("E1E07A0B-610D-4B9F-A2E0-CDFDB45C9322")>
Public Structure TypeAnalyzeSettings
    Dim bFixedMarketDate As Boolean
    ''' <summary>
    ''' A Date field left unset in a new structure holds #1/1/0001#, not an empty value.
    ''' </summary>
    Dim dMarketDate As Date
    Dim dStatsDate As Date
    Dim bStatsAtLastBar As Boolean

    Dim dLastOptimized As Date
    Dim dBTEndDate As Date
    Dim dBTRunDate As Date
    <MarshalAs(UnmanagedType.Bool)> Dim bFloatingBacktest As Boolean
    Dim dBTFixedStartDate As Date
    Dim dBTFixedEndDate As Date
    Dim nLenBT As Integer
    Dim nLenFT As Integer
    Dim bFloatingForwadTest As Boolean
    Dim dFTFixedStartDate As Date
    Dim dFTFixedEndDate As Date
    Dim dFTStartDate As Date
    Dim dFTEndDate As Date
    Dim nPass As enuNeuralNetworkPass

    Dim tCommissions As TypeTradeCommissions
    <MarshalAs(UnmanagedType.Bool)> Dim bOptimized As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bFullRun As Boolean

    Dim dSymBTStartDate As Date
    Dim dSymBTEndDate As Date

    <MarshalAs(UnmanagedType.Bool)> Dim bOptimizeAsNeeded As Boolean

    Dim nAnalyzedStrategies As enuAnalyzedStrategies
    ''' <summary>
    ''' An unsized array field is Nothing in a fresh or default structure until it is assigned or
    ''' ReDim'd.
    ''' </summary>
    Dim asStrategies() As String
End Structure
