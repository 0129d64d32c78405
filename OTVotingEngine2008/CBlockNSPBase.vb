Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>Base of the NSP blocks: a block that runs a fixed strategy (moStrategy) and hands on its signals.</summary>
<Serializable()> Public MustInherit Class CBlockNSPBase
    Inherits AlbeTix.CStrategyBlockBase


    ''' <summary>The fixed strategy the NSP block runs (loaded by the derived block).</summary>
    Protected moStrategy As New CStrategyMain

    ''' <summary>
    ''' Only msUniqueID and mbDirty are added to the serialization data; moStrategy is not written
    ''' here.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        oData.AddValue("msUniqueID", msUniqueID)
        oData.AddValue("mbDirty", mbDirty)
    End Sub

    ''' <summary>
    ''' By default there is nothing to compile, so the result is True. Derived NSP blocks can
    ''' override this.
    ''' </summary>
    Friend Overridable Function CompileStrategy() As Boolean
        Return True
    End Function

    ''' <summary>Compiles the scripts of the fixed strategy's block sUserBlock.</summary>
    Protected Function CompileNSPBlock(ByVal sUserBlock As String) As Boolean
        Dim sErrorLog As String = ""
        ' With no IDE loaded, or no script files for sUserBlock, the result is True without
        ' compiling. A block without scripts therefore counts as compiled.
        If OTVBA2008.modGlobals.goIDE Is Nothing Then Return True
        If OTVBA2008.CIDE.GetScriptFilesForProject(enuVBACompileProject.enuStrategy, sUserBlock).Length = 0 Then Return True
        ' sErrorLog receives the compiler's log, but only the Boolean result is passed back.
        Return OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.enuStrategy, sUserBlock, False, False, False, False, Nothing, sErrorLog)
    End Function

    ''' <summary>The fixed strategy's signals, copied into this block's node.</summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' The strategy fills its own signals object, which starts as Nothing and is passed ByRef.
        ' That object is then copied into this block's oSignals. This relies on moStrategy.Analyze
        ' assigning oStrategySignals, or CopyTo is called on Nothing.
        Dim oStrategySignals As CVotingSignalsBase = Nothing
        moStrategy.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oStrategySignals)
        oStrategySignals.CopyTo(oSignals, True, True, True)
    End Sub

    ''' <summary>
    ''' Forwards to the six-argument overload with Nothing for the database and the connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The NSP block writes no settings of its own and drops none on delete.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
    End Sub

    ''' <summary>
    ''' The time frames are passed to the fixed strategy, so it analyses the same periodicities and
    ''' compressions as the strategy holding this block.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        moStrategy.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
    End Sub


    Public Overrides Function LongDescription() As String
        Return TL("")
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
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' An NSP block offers no parameters to a search, takes none, and draws and answers clicks with
    ''' nothing.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub


End Class
