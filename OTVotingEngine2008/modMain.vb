' Holds the voting engine's shared identity constants, its process-wide library and manager
' objects, file extensions and size limits. The Public object globals start as Nothing, so code
' that uses one needs it assigned first. Only the trace switch and the exit-caching flag start
' with a value, and each global is one shared instance for the whole process.
Option Strict Off
Option Explicit On


Imports AlbeTix.modGUIDs
Imports AlbeTix.modStructures
Imports AlbeTix.modOTMessageLogging
Imports AlbeTix.modMath
Imports AlbeTix.modFile
Imports AlbeTix.CNSLDataProvider
Imports AlbeTix.Enums
Imports AlbeTix.CStrategy
Imports AlbeTix.modOptimizeConstants
Imports AlbeTix.modOptimize
Imports AlbeTix.modOTError
Imports OTDataStoreAPI2008.modBarData
Imports AlbeTix.modDateTime
Imports AlbeTix.CRawProviderItems
Imports OTGeneticAlgorithmSolver2008.CGeneticAlgorithmLib
Imports AlbeTix.modState
Imports AlbeTix.EnumsAutoGen
Imports AlbeTix.WeightType
Imports AlbeTix.StepType
Imports AlbeTix.WeightCalcMode
Imports AlbeTix.PrintType

Module modMain

#Region "A - Constants"
    Friend Const PROJECT_NAME As String = "Voting Engine"
    Friend Const PROJECT_NAME_SHORT As String = "VotingEngine"
    Friend Const PROJECT_NAMESPACE As String = "OTVotingEngine2008"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\VotingEngine.snk"
#End Region
#Region "GLOBALS"
    Public goIndiLib As AlbeTix.CIndicatorLibBase
    Public goGeneticAlgorithmLib As OTGeneticAlgorithmSolver2008.CGeneticAlgorithmLib
    Public goNeuralNetworkLib As OTNeuralNetworkSolver2008.CNeuralNetworkLib
    Public goTradePlanManager As AlbeTix.ITradePlanManager
    Public goSecurity As CSecurity
    ''' <summary>
    ''' TraceSwitch takes its level from the application configuration entry named TraceOptimize;
    ''' with no such entry the level is Off, so optimization tracing checked against this switch
    ''' stays silent.
    ''' </summary>
    Public gtsOptimize As New TraceSwitch("TraceOptimize", "Is optimization information dumped")
    Public gbCacheExits As Boolean = True
#End Region

#Region "Enums and Structures"

#End Region
#Region "BLOCK CONSTANTS"

    ''' <summary>
    ''' Each block library path begins with a backslash, so it can be appended to a folder path with
    ''' no separator added.
    ''' </summary>
    Friend Const INDIDLL As String = "\Dlls\OTIndicators2008.dll"
    Friend Const STOPSDLL As String = "\Dlls\OTStops2008.dll"
    Friend Const SYSTEMSSDLL As String = "\Dlls\OTSystems2008.dll"
    Friend Const STRATEGYBLOCKSDLL As String = "\Dlls\OTVotingEngine2008.dll"
#End Region

#Region "Others Constants"

    Friend Const LIBRARY_EXTENSION As String = ".nsl"
    Public Const STRATEGY_EXTENSION As String = ".ots"
    Friend Const PROFILE_EXTENSION As String = ".otp"
    Friend Const ATR_PERIOD As Integer = 14
    Friend Const MAX_STRATEGY_LEN As Integer = 34
    ''' <summary>
    ''' This literal is the default value of Date, so a Date variable that was never assigned also
    ''' compares equal to DATE_INVALID.
    ''' </summary>
    Friend Const DATE_INVALID As Date = #12:00:00 AM#
    Friend Const VOTING_ENG_NAMESPACE As String = "OTVotingEngine2008"
    Friend Const VOTING_ENG_RES_NAMSPACE As String = "OTVotingEngineResource2008"
#End Region

#Region "Global Variables"

#End Region


End Module
