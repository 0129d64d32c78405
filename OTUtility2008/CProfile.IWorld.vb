Option Strict Off
Option Explicit On

' The IWorld half of CProfile: the profile as the world the other parts see through goWorld.
Partial Public Class CProfile

#Region "IWorld: forwards to the profile's own members"

    Private Property IWorld_Name() As String Implements IWorld.Name
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            Name = value
        End Set
    End Property

    Private ReadOnly Property IWorld_MinPeriodicity() As enuPeriodicity Implements IWorld.MinPeriodicity
        Get
            Return MinPeriodicity
        End Get
    End Property

    Private ReadOnly Property IWorld_MinCompression() As Short Implements IWorld.MinCompression
        Get
            Return MinCompression
        End Get
    End Property

    Private Function IWorld_GetAnalyzeSettings(ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean Implements IWorld.GetAnalyzeSettings
        Return GetAnalyzeSettings(nMinPeriodicity, nMinCompression, tSettings)
    End Function

    Private ReadOnly Property IWorld_ProfileMode() As enuProfileMode Implements IWorld.ProfileMode
        Get
            Return ProfileMode
        End Get
    End Property

    Private ReadOnly Property IWorld_IsEODProfile() As Boolean Implements IWorld.IsEODProfile
        Get
            Return IsEODProfile
        End Get
    End Property

    Private ReadOnly Property IWorld_IsRTProfile() As Boolean Implements IWorld.IsRTProfile
        Get
            Return IsRTProfile
        End Get
    End Property

    Private ReadOnly Property IWorld_IsTestProfile() As Boolean Implements IWorld.IsTestProfile
        Get
            Return IsTestProfile
        End Get
    End Property

    Private Function IWorld_GetIndicatorColumns(ByRef asFields() As String, ByRef asSettings() As String) As Integer Implements IWorld.GetIndicatorColumns
        Return GetIndicatorColumns(asFields, asSettings)
    End Function

#End Region

#Region "IWorld: the profile's data periods (held by goVote, loaded by LoadPeriods)"

    Public ReadOnly Property NumPCS() As Integer Implements IWorld.NumPCS
        Get
            If goVote Is Nothing Then Return 0
            Return goVote.NumPeriods
        End Get
    End Property

    Public Sub PCByIndex(ByVal nIndex As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef bAnalyzeStrategies As Boolean, ByRef bAnalyzePatterns As Boolean) Implements IWorld.PCByIndex
        Dim oPeriod As CPeriod = goVote.Period(nIndex)
        nPeriodicity = oPeriod.Periodicity
        nCompression = oPeriod.Compression
        bAnalyzeStrategies = oPeriod.AnalyzeStrategies
        bAnalyzePatterns = oPeriod.AnalyzePatterns
    End Sub

    ''' <summary>True when the profile holds the period and analyses it.</summary>
    Public Function PCAnalyzed(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IWorld.PCAnalyzed
        If goVote Is Nothing Then Return False
        Dim oPeriod As CPeriod = goVote.Period(nPeriodicity, nCompression)
        Return oPeriod IsNot Nothing AndAlso oPeriod.Analyze
    End Function

#End Region

#Region "IWorld: symbols, groups and updates"

    ''' <summary>The data object of the group symbol sGroup that the program's data manager holds; Nothing when none is held.</summary>
    Public Function GetRTDataGroup(ByVal sGroup As String) As IOTRTData Implements IWorld.GetRTDataGroup
        If goBrokerManager Is Nothing OrElse goBrokerManager.DataManager Is Nothing Then Return Nothing
        Return goBrokerManager.DataManager.GetDataObject(sGroup, "", "", enuSymbolType.onctGroup)
    End Function

    ''' <summary>True when sGroup is a group symbol (asked of the main program, goOTProcessCallback.IsGroupSymbol).</summary>
    Public Function GroupExists(ByVal sGroup As String) As Boolean Implements IWorld.GroupExists
        Dim nSymbolClass As enuSymbolClass
        Dim sCorrSymbol As String = ""
        If goOTProcessCallback Is Nothing OrElse Len(Trim(sGroup)) = 0 Then Return False
        Return goOTProcessCallback.IsGroupSymbol(sGroup, "", "", SymbolTypeEnum, nSymbolClass, sCorrSymbol)
    End Function

    Public Sub Transform() Implements IWorld.Transform
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Brings the profile's signals up to its market date: the analysis of the focus list (the main program's
    ''' RunTestsAndSignals) with the profile's group-component and portfolio-simulation settings; bForced runs the back tests again.
    ''' </summary>
    Public Sub UpdateWorld(ByVal bForced As Boolean) Implements IWorld.UpdateWorld
        If goOTProcessCallback Is Nothing Then Exit Sub
        goOTProcessCallback.RunTestsAndSignals(bForced, True, MarketDate, MarketDate, 0, goGlobals.LabModeBegin, enuNeuralNetworkPass._None, AnalyzeGroupComponents, RunPortfolioSimulation, False)
    End Sub

    ''' <summary>The symbol as the main program resolves it (goOTProcessCallback.ResolveSymbolEx) in the profile's symbol type; False when it does not resolve.</summary>
    Public Function FindSymbolEx(ByVal sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, ByRef sCountry As String, ByRef sExchange As String, ByRef sGroup As String, ByRef nSymbolType As enuSymbolType) As Boolean Implements IWorld.FindSymbolEx
        Dim tDPSymbol As tSymbol
        Dim tFound As tSymbol
        If goOTProcessCallback Is Nothing Then Return False
        If Not goOTProcessCallback.ResolveSymbolEx(sSymbol, "", "", SymbolTypeEnum, tDPSymbol, tFound) Then Return False
        sBaseSymbol = tFound.sSymbol
        sName = tFound.sName
        sCountry = tFound.sCountry
        sExchange = tFound.sExchange
        sGroup = tFound.sGroup
        nSymbolType = tFound.nSymbolType
        Return True
    End Function

    ''' <summary>
    ''' A click on the vote line of bar nRec: handed to the voting block (goVote) with the best strategy's
    ''' signals of the period, as the chart does (left button 1 else 0, Shift 1 else 0).
    ''' </summary>
    Public Sub ClickVote(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal nRec As Integer, ByVal oDP As IOTDP, ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IWorld.ClickVote
        Dim oVoteBlock As INSStrategyBlock = TryCast(goVote, INSStrategyBlock)
        Dim oSignals As INSVotingSignals

        If oVoteBlock Is Nothing Or oDP Is Nothing Or oAnalyze Is Nothing Then Exit Sub
        oSignals = oAnalyze.SignalsPC(goVote.BestStrategy, nPeriodicity, nCompression)
        oVoteBlock.ClickVote(TIIf(Of Short)((nButton And enuMouseButtons.enuLeftButton) <> 0, 1, 0), TIIf(Of Short)((nShift And enuKeyMasks.enuShiftMask) <> 0, 1, 0), _
                             goVote.BestStrategy, "", CType(oDP, INSDP), oSignals, oDP.GetSymbolObject(), nPeriodicity, nCompression, nRec, "")
    End Sub

    ''' <summary>Sets the settings store's load and save counts (CIni.mnLoadCount, CIni.mnSaveCount) back to zero.</summary>
    Public Sub ResetDataLoadStatistics() Implements IWorld.ResetDataLoadStatistics
        CIni.mnLoadCount = 0
        CIni.mnSaveCount = 0
    End Sub

#End Region

End Class
