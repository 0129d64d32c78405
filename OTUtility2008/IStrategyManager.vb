Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The strategy manager (OTVotingEngine2008.CStrategyManager) as the other parts see it through
''' modMain.goVote: its strategies, periods, results and signals.
''' </summary>
<Guid("F1CF21C9-E6E3-4b9c-A57B-57370A42562D")> _
Public Interface IStrategyManager

    ''' <summary>
    ''' Declares the strategy manager's members in four groups: loading a profile's strategies and
    ''' switching them on or off by name, the list of data periods, analysing a data series into a
    ''' result and voted signals, and reading and writing the parameter set held in CSFData.
    ''' Strategies are reached by name, by index or by unique id. Periods are reached by index or by
    ''' periodicity and compression.
    ''' </summary>
    Sub Reset()
    Function LoadStrategies(ByVal sProfilePath As String, ByVal nProfileMode As enuProfileMode, ByVal oSymbol As INSSymbol, ByVal bValidateStrategySymbols As Boolean) As String
    Function NumStrategies() As Integer
    Function Strategy(ByVal nIndex As Integer) As String
    Function IsStrategyEnabled(ByVal sStrategy As String) As Boolean
    Sub EnableStrategy(ByVal sStrategy As String)
    Sub DisableStrategy(ByVal sStrategy As String)
    Function StrategyLoaded(ByVal sStrategy As String) As Boolean
    Function GetStrategyByUniqueId(ByVal sUniqueId As String) As CStrategyBlockBase
    Function IsTimeFrameEnabledForStrategy(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    Property BestStrategy() As String
    ''' <summary>
    ''' The names come back through the ByRef array, and the Integer result is the second output.
    ''' GetStrategiesInfo follows the same pattern.
    ''' </summary>
    Function GetStrategyNames(ByRef asStrategyNames() As String) As Integer
    Function GetStrategiesInfo(ByRef atStrategyInfo() As TypeStrategyRecord) As Integer
    ReadOnly Property SettingsDate() As Date

    Sub ClearPeriods()
    Sub AddPeriod(ByVal oPeriod As CPeriod)
    ReadOnly Property NumPeriods() As Integer
    ReadOnly Property Period(ByVal nIndex As Integer) As CPeriod
    ''' <summary>
    ''' An overload of the indexed Period above, told apart by its parameter types.
    ''' </summary>
    ReadOnly Property Period(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CPeriod

    ''' <summary>
    ''' Because tSettings is a ByRef structure, the implementation's changes to it reach the caller.
    ''' oVotedSignals is ByRef, so the caller's variable may end up holding a different object.
    ''' </summary>
    Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oVotedSignals As CVotingSignalsBase)
    Function GetResult(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase
    Function GetSignals(ByVal oBinReader As BinaryReader) As CVotingSignalsBase
    Sub DeleteSymbolOrders(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

    Function GetSFParameterList() As CSFData
    Sub SetSFParameters(ByVal oSFParameters As CSFData)

End Interface
