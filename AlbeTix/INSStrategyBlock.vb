' Declares the contract for a strategy block that manages its settings, analyzes a record range of
' a data object and then works from the resulting voting signals. LoadSettings, SaveSettings,
' EditSettings and DeleteSettings handle the settings, each taking a path. Analyze receives the
' periodicity and compression, a start record and a record count, and the settings and signal
' container by reference. Plotting, vote and track clicks, current stops and order details all
' take that same signal container. The two LoadSettings overloads differ only in the extra
' database and connection arguments.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("E1B7DD6D-5B18-426C-88E4-685F85B06A4C")> _
Public Interface INSStrategyBlock
	Function Name() As String
	Property UniqueID() As String
	ReadOnly Property Symbol() As String
	ReadOnly Property Timeframe() As Integer
	ReadOnly Property Dirty() As Boolean
	Function Description() As String
	Function LongDescription() As String
	ReadOnly Property HasVote() As Boolean
	ReadOnly Property HasTracks() As Boolean
	ReadOnly Property HasFilters() As Boolean
	ReadOnly Property AcceptsMultipleConnections() As Boolean
	ReadOnly Property Trainable() As enuAITrain
	ReadOnly Property SettingsDate() As Date
	Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
	Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
	Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
	Sub DeleteSettings(ByVal sPath As String)
	''' <summary>
	''' anPeriodicity and anCompression are ByRef arrays paired by index, and nNumPCs gives the
	''' number of pairs.
	''' </summary>
	Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
	''' <summary>
	''' tSettings and oVotedSignals are ByRef, so the block can replace the caller's settings
	''' structure or signal container.
	''' </summary>
	Sub Analyze(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByRef oVotedSignals As INSVotingSignals)
	Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
	Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
	Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oSignals As INSVotingSignals, ByVal oPlot As IOTSystemPlot, ByVal oDisplaySettings As INSDisplaySettings)
	Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal oStopInfo As INSStopInfo)
	''' <summary>
	''' The returned Single array comes with the ByRef bValidParams flag, which the caller reads
	''' along with it.
	''' </summary>
	Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSystem As Boolean, ByRef bValidParams As Boolean) As Single()
	''' <summary>
	''' This overload adds a DAO database and an OLE DB connection to the four paths, so callers
	''' pick it by argument count.
	''' </summary>
	Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
	''' <summary>
	''' The Boolean result comes together with five ByRef outputs: signal and entry dates, the
	''' advisor, and the closest stop's name and level.
	''' </summary>
	Function CurrentOrderDetails(ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean
	''' <summary>
	''' MechanicalExits and NoOptimization are parameterless Boolean queries about the block.
	''' </summary>
	Function MechanicalExits() As Boolean
	Function NoOptimization() As Boolean
End Interface
