Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTVBA2008

''' <summary>
''' One strategy (.ots file): a tree of strategy blocks (CVotingTree, kept in the file's "Ini"
''' table) whose root is the last block. Analyze runs each branch from its first blocks towards the
''' root; every block gets a signals node named after it that holds its children's nodes.
''' </summary>
<Serializable()> Public Class CStrategyMain
    Inherits AlbeTix.CStrategyBlockBase

    ''' <summary>
    ''' Holds one strategy as a tree of blocks and acts for the whole tree. Blocks() lists every
    ''' block from moTree.GetStrategies(). Most members either pass a call on to each block or
    ''' combine the blocks' answers. LoadSettings replaces the tree from the strategy file and then
    ''' loads each block. SaveSettings writes the tree, then each block, then the
    ''' MechanicalExits/NonOptimized summary that GetStrategyInfo reads without building the
    ''' strategy. Analyze walks the tree children-first, so each block analyzes after all its
    ''' children. The paths remembered at load are reused by the edit, save and vote-probe paths.
    ''' mcolTimeframes must be known before LoadSettings for the blocks to receive it.
    ''' </summary>
    Private Const INI_TABLE As String = "Ini"
    Private Const INFO_SECTION As String = "StrategyInfo"

    Private moTree As New CVotingTree
    Private msStrategyPath As String = ""
    Private msProfilePath As String = ""
    Private msResultsPath As String = ""
    Private msPassword As String = ""
    Private mbAllTimeframes As Boolean
    ''' <summary>The enabled timeframes, each CPeriod keyed by itself (as frmStrategyMain keeps them).</summary>
    Private mcolEnabledTimeframes As New SortedList

    Public Sub New()
        ' Starts empty so that LoadSettings, which passes timeframes on only when some are set,
        ' works before SetTimeFrames is ever called.
        mcolTimeframes = New SortedList
    End Sub

#Region " Strategy info "

    ''' <summary>True when the strategy file's Ini table already holds the strategy info SaveSettings writes.</summary>
    Public Shared Function HasStrategyInfo(ByVal oIni As CIni) As Boolean
        ' Both keys must be present; the non-short-circuit And queries both.
        Return oIni.IsExistData(INFO_SECTION, "MechanicalExits") And oIni.IsExistData(INFO_SECTION, "NonOptimized")
    End Function

    ''' <summary>Reads the strategy info; False (and both flags False) when the file holds none yet.</summary>
    Public Shared Function GetStrategyInfo(ByVal oIni As CIni, ByRef bMechanicalExits As Boolean, ByRef bNonOptimized As Boolean) As Boolean
        If Not HasStrategyInfo(oIni) Then
            bMechanicalExits = False
            bNonOptimized = False
            Return False
        End If
        ' False is the default passed to LoadData for each flag.
        bMechanicalExits = oIni.LoadData(INFO_SECTION, "MechanicalExits", False)
        bNonOptimized = oIni.LoadData(INFO_SECTION, "NonOptimized", False)
        Return True
    End Function

#End Region

#Region " Blocks "

    Private Function Blocks() As ICollection
        ' Every block in the tree, in the order of the SortedList, which is used by all the loops
        ' below.
        Return moTree.GetStrategies().Values
    End Function

    Private Function FindBlock(ByVal oType As Type) As CStrategyBlockBase
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' IsInstanceOfType also matches subclasses. The first match in Blocks() order wins,
            ' and Nothing is returned when there is none.
            If oType.IsInstanceOfType(oBlock) Then Return oBlock
        Next
        Return Nothing
    End Function

    Public Function GetStopsBlock() As CBlockStops
        Return CType(FindBlock(GetType(CBlockStops)), CBlockStops)
    End Function

    Public Function GetTradePlansBlock() As CBlockTradePlans
        Return CType(FindBlock(GetType(CBlockTradePlans)), CBlockTradePlans)
    End Function

    Public Function GetClassicOTVotingBlock() As CBlockClassicOTVoting
        Return CType(FindBlock(GetType(CBlockClassicOTVoting)), CBlockClassicOTVoting)
    End Function

    ''' <summary>Compiles the strategy's own scripts and those of its NSP blocks.</summary>
    Public Function CompileStrategy(ByVal sName As String) As Boolean
        Dim sErrorLog As String = ""
        Dim bOK As Boolean = True
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' And, not AndAlso, so every NSP block still compiles after an earlier one fails.
            If TypeOf oBlock Is CBlockNSPBase Then bOK = bOK And CType(oBlock, CBlockNSPBase).CompileStrategy()
        Next
        ' With no IDE, or no strategy script files for sName, only the blocks' results count.
        If OTVBA2008.modGlobals.goIDE Is Nothing Then Return bOK
        If CIDE.GetScriptFilesForProject(enuVBACompileProject.enuStrategy, sName).Length = 0 Then Return bOK
        Return bOK And OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.enuStrategy, sName, False, False, False, False, Nothing, sErrorLog)
    End Function

#End Region

#Region " Timeframes "

    Public Property AllTimeframes() As Boolean
        Get
            Return mbAllTimeframes
        End Get
        Set(ByVal Value As Boolean)
            mbAllTimeframes = Value
        End Set
    End Property

    Public Sub ClearEnabledTimeframes()
        mcolEnabledTimeframes.Clear()
    End Sub

    Public Sub EnableTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        ' Adding the same periodicity and compression twice is ignored.
        If Not TimeframeEnabled(nPeriodicity, nCompression) Then
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            mcolEnabledTimeframes.Add(oPeriod, oPeriod)
        End If
    End Sub

    Public Function TimeframeEnabled(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        For Each oPeriod As CPeriod In mcolEnabledTimeframes.Values
            If oPeriod.Periodicity = nPeriodicity And oPeriod.Compression = nCompression Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property NumEnabledTimeframes() As Integer
        Get
            Return mcolEnabledTimeframes.Count
        End Get
    End Property

    Public Function GetEnabledTimeframe(ByVal nIndex As Integer) As CPeriod
        Return CType(mcolEnabledTimeframes.GetByIndex(nIndex), CPeriod)
    End Function

    ''' <summary>The profile's timeframes: kept as the list the editor offers, and handed to every block.</summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim i As Integer
        Dim oPeriod As CPeriod
        ' The list is rebuilt on each call, so timeframes left out of the new arrays are dropped.
        ' nNumPCs of 0 leaves it empty.
        mcolTimeframes = New SortedList
        For i = 0 To nNumPCs - 1
            oPeriod = New CPeriod(anPeriodicity(i), anCompression(i))
            ' Duplicates by Key are kept once here, but the blocks below still get the arrays as
            ' passed, duplicates included.
            If Not mcolTimeframes.ContainsKey(oPeriod.Key) Then mcolTimeframes.Add(oPeriod.Key, oPeriod)
        Next
        For Each oBlock As CStrategyBlockBase In Blocks()
            oBlock.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
        Next
    End Sub

#End Region

#Region " Description "

    ''' <summary>The strategy's name (its unique ID); "Strategy" before one is given.</summary>
    Public Overrides Function Name() As String
        ' Only Nothing falls back to "Strategy"; an empty ID is returned as it is.
        Return If(msUniqueID, "Strategy")
    End Function

    Public Overrides Function Description() As String
        Return TL("Strategy")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Strategy %1", msUniqueID)
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            ' The flags describe the root block only; with no root they are False.
            Return moTree.moBlock IsNot Nothing AndAlso moTree.moBlock.HasFilters
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return moTree.moBlock IsNot Nothing AndAlso moTree.moBlock.HasTracks
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return moTree.moBlock IsNot Nothing AndAlso moTree.moBlock.HasVote
        End Get
    End Property

    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            ' The strategy is dirty when it or any block is dirty, so a change in a block alone is
            ' enough.
            If mbDirty Then Return True
            For Each oBlock As CStrategyBlockBase In Blocks()
                If oBlock.Dirty Then Return True
            Next
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property SettingsDate() As Date
        Get
            ' The latest of the tree's date and every block's date.
            Dim dDate As Date = moTree.mdSettingsDate
            For Each oBlock As CStrategyBlockBase In Blocks()
                If oBlock.SettingsDate > dDate Then dDate = oBlock.SettingsDate
            Next
            Return dDate
        End Get
    End Property

    Public Overrides ReadOnly Property Trainable() As enuAITrain
        Get
            For Each oBlock As CStrategyBlockBase In Blocks()
                ' The first block with a non-zero value decides. With none, the base class
                ' answers.
                If oBlock.Trainable <> 0 Then Return oBlock.Trainable
            Next
            Return MyBase.Trainable
        End Get
    End Property

    ''' <summary>True when any block of the strategy gives mechanical exits.</summary>
    Public Overrides Function MechanicalExits() As Boolean
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' Any one block is enough. A strategy with no blocks has no mechanical exits.
            If oBlock.MechanicalExits Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when no block of the strategy can be optimized.</summary>
    Public Overrides Function NoOptimization() As Boolean
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' Every block must agree, so a strategy with no blocks counts as not optimizable.
            If Not oBlock.NoOptimization Then Return False
        Next
        Return True
    End Function

    ''' <summary>Each block's parameters under its unique ID (the level the Strategy Finder's parameters name after the strategy); a block without any is left out.</summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim colItem As SortedList
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' Each block's list compares names without regard to case.
            colItem = New SortedList(New CaseInsensitiveComparer)
            oBlock.GetParameterList(colItem)
            ' Assigning by index replaces any entry colList already had under that ID.
            If colItem.Count > 0 Then colList(oBlock.UniqueID) = colItem
        Next
    End Sub

    ''' <summary>Hands each block the values under its unique ID.</summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' Blocks whose ID is missing from colList keep their current parameters.
            If colList.Contains(oBlock.UniqueID) Then oBlock.SetParameters(CType(colList(oBlock.UniqueID), SortedList))
        Next
    End Sub

#End Region

#Region " Load / Save "

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' Without a DAO database or OLE DB connection; each block is handed Nothing for both.
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    ''' <summary>Loads the block tree from the strategy file, then each block's own settings.</summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        msStrategyPath = sStrategyPath
        msProfilePath = sProfilePath
        msResultsPath = sResultsPath
        msPassword = sStrategyPassWord
        ' The old tree is dropped before loading, so no block of a previously loaded strategy
        ' survives.
        moTree = New CVotingTree
        moTree.Load(sStrategyPath, INI_TABLE, sStrategyPassWord, oDB)
        For Each oBlock As CStrategyBlockBase In Blocks()
            oBlock.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            ' Blocks get the timeframes only when SetTimeFrames supplied some beforehand.
            If mcolTimeframes IsNot Nothing AndAlso mcolTimeframes.Count > 0 Then SetBlockTimeFrames(oBlock)
        Next
        ' Only the tree's date is taken here. The SettingsDate property still adds the blocks'
        ' dates.
        mdSettingsDate = moTree.mdSettingsDate
        mbDirty = False
    End Sub

    Private Sub SetBlockTimeFrames(ByVal oBlock As CStrategyBlockBase)
        ' Arrays are sized from the de-duplicated list and filled in its sorted order. Example: 3
        ' distinct timeframes give indexes 0 to 2.
        Dim anPeriodicity(mcolTimeframes.Count - 1) As enuPeriodicity
        Dim anCompression(mcolTimeframes.Count - 1) As Short
        Dim i As Integer
        For i = 0 To mcolTimeframes.Count - 1
            anPeriodicity(i) = CType(mcolTimeframes.GetByIndex(i), CPeriod).Periodicity
            anCompression(i) = CType(mcolTimeframes.GetByIndex(i), CPeriod).Compression
        Next
        oBlock.SetTimeFrames(CShort(mcolTimeframes.Count), anPeriodicity, anCompression)
    End Sub

    ''' <summary>Saves the tree, every block and the strategy info into the strategy file sPath.</summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim oIni As CIni
        ' An empty path saves back to the file last loaded, edited or saved.
        If Len(sPath) = 0 Then sPath = msStrategyPath
        moTree.Save(sPath, INI_TABLE)
        For Each oBlock As CStrategyBlockBase In Blocks()
            ' Each block is saved with bReSave True, whatever the caller passed.
            oBlock.SaveSettings(sPath, True)
        Next
        ' The summary is written after the blocks, from their current state, so GetStrategyInfo
        ' matches what was just saved.
        oIni = New CIni(sPath, INI_TABLE)
        oIni.SaveData(INFO_SECTION, "MechanicalExits", MechanicalExits())
        oIni.SaveData(INFO_SECTION, "NonOptimized", NoOptimization())
        oIni.Dispose()
        ' Later saves without a path go to this file.
        msStrategyPath = sPath
        mdSettingsDate = Now
        mbDirty = False
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        ' Only the blocks' settings are deleted; the tree in the Ini table is left as it is.
        For Each oBlock As CStrategyBlockBase In Blocks()
            oBlock.DeleteSettings(sPath)
        Next
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    ''' <summary>
    ''' Opens the flowchart editor on this strategy. On OK the edited tree and timeframes are taken
    ''' over and saved (to the path chosen with Save As, if any).
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim sError As String = String.Empty
        Dim oForm As frmStrategyMain = Nothing
        Dim oTree As CVotingTree = Nothing
        Dim sNewPath As String = ""
        Try
            If Len(sPath) > 0 Then msStrategyPath = sPath
            oForm = New frmStrategyMain
            ' The editor works on a clone, so Cancel or an error leaves moTree as it was.
            oForm.InitEditMode(msStrategyPath, msProfilePath, msResultsPath, moTree.Clone(), sProfileName, msUniqueID, mcolTimeframes, mcolEnabledTimeframes, mbAllTimeframes, TL("Editing: %1", msUniqueID), delAddParam)
            ' Anything but OK returns False without saving.
            If oForm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
            oForm.GetValues(oTree, sNewPath)
            moTree = oTree
            mbAllTimeframes = oForm.AllTimeframes
            If Len(sNewPath) > 0 Then msStrategyPath = sNewPath
            ' Saving right away also writes the strategy info for the edited tree.
            SaveSettings(msStrategyPath, True)
            Return True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        Finally
            If oForm IsNot Nothing Then oForm.Dispose()
        End Try
    End Function

#End Region

#Region " Analysis "

    ''' <summary>
    ''' Runs the strategy: oSignals comes back as the root block's signals node (a new one when
    ''' Nothing is passed), named after the strategy's root block.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim oRoot As CVotingSignalsBase
        ' A strategy with no root block still returns a node with an empty vote line, so callers
        ' always get a signals object.
        If moTree.moBlock Is Nothing Then
            oRoot = New CVotingSignals(msUniqueID, True, False, False, 0)
            oRoot.SetVoteLine(nPeriodicity, nCompression, 0, Nothing, Nothing, Nothing, Nothing)
        Else
            oRoot = AnalyzeTree(moTree, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult)
        End If
        oRoot.SetSymbol(oDP.Symbol)
        oRoot.SetCountry(oDP.Country)
        oRoot.SetExchange(oDP.Exchange)
        oRoot.SetSymbolType(oDP.SymbolType)
        ' A caller's existing object is filled by CopyTo rather than replaced, so references the
        ' caller holds to it stay valid.
        If oSignals Is Nothing Then
            oSignals = oRoot
        Else
            oRoot.CopyTo(oSignals, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' The children run first. A block with one child sees that child's results copied into its
    ''' own node (and the child's node as its only child); with several, it reads them through
    ''' ChildSignals.
    ''' </summary>
    Private Function AnalyzeTree(ByVal oTree As CVotingTree, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase) As CVotingSignalsBase
        ' moBlock must be set in every subtree; Analyze checks this only for the root.
        Dim oBlock As CStrategyBlockBase = oTree.moBlock
        Dim nIndex As Integer
        ' The node has one child slot per subtree; a leaf has zero, so the loop below is skipped.
        Dim oNode As CVotingSignalsBase = New CVotingSignals(oBlock.UniqueID, oBlock.HasVote, oBlock.HasTracks, oBlock.HasFilters, oTree.maoTree.Length)
        Dim oChild As CVotingSignalsBase

        For nIndex = 0 To oTree.maoTree.Length - 1
            ' Depth-first: a child's whole branch is analyzed before the next child. Example: a
            ' root with children A and B analyzes A's branch, then B's, then the root, with A and
            ' B in slots 0 and 1.
            oChild = AnalyzeTree(oTree.maoTree(nIndex), oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult)
            oNode.ChildSignals(nIndex) = oChild
            If oTree.maoTree.Length = 1 Then
                ' This copy happens before oBlock.Analyze, so a block with a single child starts
                ' from that child's results.
                oChild.CopyTo(oNode, True, True, True)
            End If
        Next
        oBlock.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oNode)
        Return oNode
    End Function

    ''' <summary>
    ''' A click on a block goes to that block. A click on the strategy itself goes to its last
    ''' block; with Shift held or the right button it opens the editor in vote-probe mode.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim colBlocks As SortedList = moTree.GetStrategies()
        Dim oForm As frmStrategyMain
        ' A known block ID always wins. An unknown or empty ID falls through to the cases below.
        If Len(sBlockId) > 0 AndAlso colBlocks.ContainsKey(sBlockId) Then
            CType(colBlocks(sBlockId), CStrategyBlockBase).ClickVote(nButton, nShift, sStrategyId, sBlockId, oDP, oResult, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
        ElseIf nShift <> 0 Or nButton = System.Windows.Forms.MouseButtons.Right Then
            oForm = New frmStrategyMain
            ' Vote-probe mode gets the live tree, not a clone.
            oForm.InitVoteProbeMode(msStrategyPath, msProfilePath, msResultsPath, moTree, "", msUniqueID, mcolTimeframes, mcolEnabledTimeframes, mbAllTimeframes, TL("Vote probe: %1", msUniqueID), oDP, oSignals, oSymbol, oResult, lRec)
            oForm.ShowDialog()
            oForm.Dispose()
        ElseIf moTree.moBlock IsNot Nothing Then
            ' The root is passed its own ID in place of the one that was clicked.
            moTree.moBlock.ClickVote(nButton, nShift, sStrategyId, moTree.moBlock.UniqueID, oDP, oResult, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
        End If
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
        Dim colBlocks As SortedList = moTree.GetStrategies()
        ' Clicks on an ID that is not in the tree are ignored.
        If colBlocks.ContainsKey(sUniqueId) Then
            CType(colBlocks(sUniqueId), CStrategyBlockBase).ClickTrack(nButton, nShift, sUniqueId, oDP, oResult, oSignals, nPeriodicity, nCompression, sName, nType)
        End If
    End Sub

    ''' <summary>Plots through the block named sUniqueId, or through the last block.</summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
        Dim colBlocks As SortedList = moTree.GetStrategies()
        Dim oBlock As CStrategyBlockBase = moTree.moBlock
        ' Falls back to the root when the ID is empty or unknown. The chosen block is given its
        ' own ID.
        If Len(sUniqueId) > 0 AndAlso colBlocks.ContainsKey(sUniqueId) Then oBlock = CType(colBlocks(sUniqueId), CStrategyBlockBase)
        If oBlock Is Nothing Then Exit Sub
        oBlock.Plot(oBlock.UniqueID, sName, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
    End Sub

    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)
        ' Precedence: the stops block, then the trade-plans block, then the root. With none of
        ' these, nothing is reported.
        Dim oBlock As CStrategyBlockBase = GetStopsBlock()
        If oBlock Is Nothing Then oBlock = GetTradePlansBlock()
        If oBlock Is Nothing Then oBlock = moTree.moBlock
        If oBlock IsNot Nothing Then oBlock.GetCurrentStops(oBlock.UniqueID, oDP, oSignals, oResult, oStopInfo)
    End Sub

#End Region

#Region " Results and scripts (passed to every block) "

    Public Overrides Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        ' This and the following pass-throughs reach each block in Blocks() order.
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType) : Next
    End Sub

    Public Overrides Sub DeleteResultsNotInFL(ByVal sProfilePath As String)
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.DeleteResultsNotInFL(sProfilePath) : Next
    End Sub

    Public Overrides Sub DeleteResultsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.DeleteResultsByFilter(sProfilePath, sOmniDataDBPath, sKeepFilter, bStaticList) : Next
    End Sub

    Public Overrides Sub ReleaseResultsDatabase()
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.ReleaseResultsDatabase() : Next
    End Sub

    Public Overrides Sub AcquireResultsDatabase(ByVal sResultsDB As String)
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.AcquireResultsDatabase(sResultsDB) : Next
    End Sub

    Public Overrides Sub ResetCache()
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.ResetCache() : Next
    End Sub

    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.VBAScriptDeleted(nType, sProgID) : Next
    End Sub

    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.VBAScriptChanged(anType, asProgID) : Next
    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.VBAScriptChangedFinalCall() : Next
    End Sub

    Public Overrides Sub Dispose()
        ' Only the blocks are disposed; the tree and the timeframe lists are left as they are.
        For Each oBlock As CStrategyBlockBase In Blocks() : oBlock.Dispose() : Next
    End Sub

#End Region

End Class
