' Keeps the set of loaded strategy objects, one CStrategyMain per strategy file, in a SortedList
' keyed by the full .ots path, and mirrors each strategy's enabled flag in the shared profile ini.
' AddStrategy creates, registers and initialises a strategy and then raises StrategyAdded.
' RemoveStrategy and DeleteStrategy tear it down, delete its scripts and profile settings, and
' raise StrategyRemoved. Lookups by name rebuild the key as AppPath\Strategies\<name>.ots, so that
' key must match the path given to AddStrategy exactly. Each member logs any exception that
' FilterNativeException accepts and returns the type's default value; other exceptions propagate
' to the caller.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

<ComClass("DEEDDB94-C336-4931-8C98-37D84C6CD933", "4D0F52F8-1339-4139-9590-80365068250E")>
Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase

    Implements OTUtility2008.IStrategyManager

    Public Event BestStrategyChanged As BestStrategyChangedEventHandler '* UNIQUE ID OF THE ACTIVE STRATEGY (CStrategyMain.UniqueId()) - SENT BY ROBOTRADER LOADER 27-Jan-05
    Public Event StrategyAdded As StrategyAddedEventHandler
    Public Event StrategyRemoved As StrategyRemovedEventHandler

    ''' <summary>
    ''' Backing value for BoostPriority; in this class only that property reads or writes it.
    ''' </summary>
    Private mbBoostPriority As Boolean

    ''' <summary>
    ''' Set together with msProfileName, and only through the ProfilePath setter.
    ''' </summary>
    Private msProfilePath As String
    Private msProfileName As String

    ''' <summary>
    ''' May be Nothing, so ResetCache and Reset check it first; Reset disposes it and drops the
    ''' reference.
    ''' </summary>
    Private moResultsMgr As OTDataStoreAPI2008.CResultsMgr

    ''' <summary>
    ''' Loaded strategies: the key is the strategy file path, the value a CStrategyMain. Because the
    ''' list is sorted by key, index order in Strategy(nIndex) follows path order, not the order
    ''' strategies were added.
    ''' </summary>
    Private mcolStrategies As New SortedList

    Private mcolPeriods As New SortedList

    Private moVote As New CBlockVoting
    Private moRanking As New CBlockSystemRanking
    Private moStops As New CBlockStops

    Private mdChangedBackTest As Date

    ''' <summary>
    ''' Symbol array plus its count of used entries; Reset empties both together so they stay
    ''' consistent.
    ''' </summary>
    Private matSymbols() As tSymbol
    Private mnNumSymbols As Integer

    '* THIS SETTING IS NOT CURRENTLY USED ANYWHERE!
    Private Const INI_ITEM_DATE_TRAINING As String = "NeuralNetwork Training Date"
    Private Const INI_SECT_TODO As String = "To Do List"
    Private Const INI_ITEM_DATE_TEST_PERIOD As String = "Test Period Date"

    Private mbLoadingStrategies As Boolean

    Private mbExitOnReversingSignals As Boolean
    Private mbUseReinforcingSignals As Boolean

    Private msBadSystemNames As String
    Private mbValidateStrategySystemsCalled As Boolean

    ''' <summary>
    ''' Stores the full profile path and derives the profile name from it, e.g. a value ending in
    ''' \Day.ini gives msProfileName "Day".
    ''' </summary>
    Public WriteOnly Property ProfilePath() As String
        Set(ByVal Value As String)

            Const sFUNC_NAME As String = "ProfilePath(Set)"

            Dim sNativeExceptionInfo As String = String.Empty

            Try

                msProfilePath = Value
                msProfileName = System.IO.Path.GetFileNameWithoutExtension(Value)

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
                ' Reached only when FilterNativeException returns True; the native details in
                ' sNativeExceptionInfo are appended to the stack trace that is logged, and the
                ' exception goes no further.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Forwards the cache reset to every loaded strategy and then to the results manager, if one
    ''' exists; the strategies stay loaded.
    ''' </summary>
    Public Overrides Sub ResetCache()
        Const sFUNC_NAME As String = "ResetCache"
        Dim oStrategy As CStrategyMain
        Dim sNativeExceptionInfo As String = String.Empty
        Try


            For Each oStrategy In mcolStrategies.Values
                oStrategy.ResetCache()
            Next

            If Not moResultsMgr Is Nothing Then
                moResultsMgr.ResetCache()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Full teardown: disposes every strategy and the results manager, empties the list and the
    ''' symbols, and sets mdSettingsDate back to Date.MinValue. No StrategyRemoved events are raised
    ''' here, unlike RemoveStrategy.
    ''' </summary>
    Public Sub Reset() Implements IStrategyManager.Reset
        Const sFUNC_NAME As String = "Reset"

        Dim oStrategy As CStrategyMain
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            For Each oStrategy In mcolStrategies.Values
                ' Each strategy is disposed while the list still holds it, and the list is cleared
                ' only afterwards, because clearing first would leave nothing to iterate over.
                CType(oStrategy, IDisposable).Dispose()
            Next

            If Not moResultsMgr Is Nothing Then
                moResultsMgr.Dispose()
                moResultsMgr = Nothing
            End If

            mcolStrategies.Clear()

            mdSettingsDate = Date.MinValue

            '* CLEAR ALL SYMBOLS
            ReDim matSymbols(-1)
            mnNumSymbols = 0

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload that passes Nothing for both the DAO database and the OLE DB
    ''' connection; on a handled error it returns Nothing.
    ''' </summary>
    Public Function AddStrategy(ByVal sPath As String) As CStrategyMain
        Const sFUNC_NAME As String = "AddStrategy"

        Dim sNativeExceptionInfo As String = String.Empty
        Try

            AddStrategy = AddStrategy(sPath, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Registers the strategy under sPath before InitStrategy runs, so the entry is already in the
    ''' list during initialisation, and stays there if InitStrategy throws. StrategyAdded is raised
    ''' only when initialisation returns normally.
    ''' </summary>
    Public Function AddStrategy(ByVal sPath As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection) As CStrategyMain
        Const sFUNC_NAME As String = "AddStrategy"

        Dim oStrategy As CStrategyMain
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            oStrategy = New CStrategyMain

            ' A second add of the same path throws here; the catch below logs it, so the caller
            ' gets Nothing instead of an exception and the existing entry is left as it was.
            If mcolStrategies.Contains(sPath) = True Then Throw New Exception("AddStrategy: duplicate strategy - " & sPath)

            '* ADD THE STRATEGY
            mcolStrategies.Add(sPath, oStrategy)

            '* ...AND INIT THE STRATEGY
            InitStrategy(oStrategy, sPath, oDB, oADOConn)

            ' UniqueID is read after InitStrategy, so listeners receive the identifier of the
            ' initialised strategy.
            RaiseEvent StrategyAdded(oStrategy.UniqueID)

            Return oStrategy

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the strategy by its exact path key, disposes it, drops it from the list, deletes
    ''' its system-code scripts, disables its profile entry, stamps the settings date and raises
    ''' StrategyRemoved. An unknown path throws, is logged, and changes nothing.
    ''' </summary>
    Public Sub RemoveStrategy(ByVal sPath As String)
        Const sFUNC_NAME As String = "RemoveStrategy"
        Dim oStrategy As CStrategyMain
        Dim sStrategy As String
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            If mcolStrategies.Contains(sPath) = False Then Throw New Exception("RemoveStrategy called with invalid strategy: " & sPath)

            oStrategy = mcolStrategies.Item(sPath)
            ' The UniqueID is captured before Dispose because it is still needed afterwards for
            ' script deletion and for the StrategyRemoved event.
            sStrategy = oStrategy.UniqueID

            CType(oStrategy, IDisposable).Dispose()

            mcolStrategies.Remove(sPath)

            '* DELETE ALL SCRIPTS ASSOCIATED WITH THE STRATEGY
            OTVBA2008.CIDE.DeleteProjectScripts(enuVBACompileProject.enuSystemCode, sStrategy)
            ' The enabled flag is keyed by the file name without extension, e.g.
            ' ...\Strategies\Trend.ots turns off the "Trend" entry under Strategies.
            DisableStrategy(System.IO.Path.GetFileNameWithoutExtension(sPath))

            ' Records the time of this change in the settings date.
            StrategyManagerSettingsDate = Now

            RaiseEvent StrategyRemoved(sStrategy)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Removes a strategy by name: unloads it if it is loaded, deletes its
    ''' TimeFrameEnabled_&lt;name&gt; profile section and deletes the .ots file from disk. Unlike
    ''' Remove, it works on strategies that are not loaded.
    ''' </summary>
    Public Sub DeleteStrategy(ByVal sStrategy As String)
        Const sFUNC_NAME As String = "DeleteStrategy"
        Dim sPath As String
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            ' Example: sStrategy "Trend" gives AppPath\Strategies\Trend.ots, which is the same key
            ' that StrategyLoaded and Strategy(name) build.
            sPath = OTUtility2008.modAppUtils.AppPath & "\Strategies\" & sStrategy & ".ots"

            If StrategyLoaded(sStrategy) = True Then
                RemoveStrategy(sPath)
            End If

            '* REMOVE THE TF ENABLED SETTINGS
            goProfileIni.DeleteSection("TimeFrameEnabled_" & sStrategy)

            ' Dir returns an empty string when the file does not exist, so Len gives 0 (False) and
            ' Kill is skipped; any other length deletes the file.
            If Len(Dir(sPath)) Then Kill(sPath)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    Public Function NumStrategies() As Integer Implements IStrategyManager.NumStrategies
        Const sFUNC_NAME As String = "NumStrategies"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            NumStrategies = mcolStrategies.Count

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' nIndex is a zero-based position in the path-sorted list; an index out of range raises an
    ''' exception that is logged, and the function returns Nothing.
    ''' </summary>
    Public Function Strategy(ByVal nIndex As Integer) As String Implements IStrategyManager.Strategy
        Const sFUNC_NAME As String = "Strategy"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Strategy = CType(mcolStrategies.GetByIndex(nIndex), CStrategyMain).UniqueID

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the path key from the name and returns that strategy object; a name that is not
    ''' loaded throws, is logged, and gives Nothing.
    ''' </summary>
    Public Function Strategy(ByVal sStrategyName As String) As CStrategyMain
        Const sFUNC_NAME As String = "Strategy"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim sPath As String = OTUtility2008.modAppUtils.AppPath & "\Strategies\" & sStrategyName & ".ots"
            If mcolStrategies.Contains(sPath) = False Then
                Throw New Exception("Strategy called with invalid strategy: " & sPath)
            Else
                Strategy = CType(mcolStrategies.Item(sPath), CStrategyMain)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Opens the strategy file's "Ini" section and reads its mechanical flag. If the first read
    ''' returns False, GetStrategiesInfo is called and the info is read again from a freshly opened
    ''' ini, and the result of the second read decides the answer.
    ''' </summary>
    Public Function IsMechanicalStrategy(ByVal sStrategyPath As String) As Boolean
        Const sFUNC_NAME As String = "IsMechanicalStrategy"
        Dim oIni As OTUtility2008.CIni
        Dim arrInfo() As AlbeTix.TypeStrategyRecord
        Dim nInfoCount As Integer
        Dim bSystemsOnly As Boolean
        Dim bMechanical As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            '* FIRST STRATEGY BEING ADDED?
            oIni = New OTUtility2008.CIni(sStrategyPath, "Ini")
            ' Each CIni is disposed before the next one is opened, so only one handle on the
            ' strategy file is open at any time.
            If CStrategyMain.GetStrategyInfo(oIni, bMechanical, bSystemsOnly) = False Then
                Call GetStrategiesInfo(arrInfo)
            End If
            oIni.Dispose()

            oIni = New OTUtility2008.CIni(sStrategyPath, "Ini")
            Call CStrategyMain.GetStrategyInfo(oIni, bMechanical, bSystemsOnly)

            oIni.Dispose()

            Return bMechanical

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same two-pass read as IsMechanicalStrategy: a first read from the ini, a call to
    ''' GetStrategiesInfo when that read fails, then a second read from a new CIni.
    ''' </summary>
    Public Function IsNonOptimizedStrategy(ByVal sStrategyPath As String) As Boolean
        Const sFUNC_NAME As String = "IsNonOptimizedStrategy"
        Dim oIni As OTUtility2008.CIni
        Dim asInfo As String
        Dim arrInfo() As AlbeTix.TypeStrategyRecord
        Dim nInfoCount As Integer
        Dim bOptimized As Boolean
        Dim bMechanical As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try


            '* FIRST STRATEGY BEING ADDED?
            oIni = New OTUtility2008.CIni(sStrategyPath, "Ini")
            If CStrategyMain.GetStrategyInfo(oIni, bOptimized, bMechanical) = False Then
                Call GetStrategiesInfo(arrInfo)
            End If
            oIni.Dispose()

            oIni = New OTUtility2008.CIni(sStrategyPath, "Ini")
            Call CStrategyMain.GetStrategyInfo(oIni, bOptimized, bMechanical)

            oIni.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the Strategies entry for this name from the profile ini, with False as the argument
    ''' passed for a missing entry; EnableStrategy and DisableStrategy write True or False to the
    ''' same entry.
    ''' </summary>
    Public Function IsStrategyEnabled(ByVal sStrategy As String) As Boolean Implements IStrategyManager.IsStrategyEnabled
        Const sFUNC_NAME As String = "IsStrategyEnabled"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Return goProfileIni.LoadData("Strategies", sStrategy, False)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    Public Sub EnableStrategy(ByVal sStrategy As String) Implements IStrategyManager.EnableStrategy
        Const sFUNC_NAME As String = "EnableStrategy"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            goProfileIni.SaveData("Strategies", sStrategy, True)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    Public Sub DisableStrategy(ByVal sStrategy As String) Implements IStrategyManager.DisableStrategy
        Const sFUNC_NAME As String = "DisableStrategy"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            goProfileIni.SaveData("Strategies", sStrategy, False)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes False for each loaded strategy, keyed by its UniqueID, not by file name; strategies
    ''' that are not loaded keep their entries.
    ''' </summary>
    Public Sub DisableAllStrategies()
        Const sFUNC_NAME As String = "DisableAllStrategies"
        Dim oStrategy As CStrategyMain
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            For Each oStrategy In mcolStrategies.Values
                goProfileIni.SaveData("Strategies", oStrategy.UniqueID, False)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the flag under Analysis/Enabled; IsAnalysisEnabled reads it back and passes True
    ''' where IsStrategyEnabled passes False.
    ''' </summary>
    Public Sub EnableAnalysis(ByVal bEnable As Boolean)
        Const sFUNC_NAME As String = "EnableAnalysis"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            goProfileIni.SaveData("Analysis", "Enabled", bEnable)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    Public Function IsAnalysisEnabled() As Boolean
        Const sFUNC_NAME As String = "IsAnalysisEnabled"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Return goProfileIni.LoadData("Analysis", "Enabled", True)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Checks only whether the rebuilt path key is present in the list; it does not look at the
    ''' file on disk or at the enabled flag.
    ''' </summary>
    Public Function StrategyLoaded(ByVal sStrategy As String) As Boolean Implements IStrategyManager.StrategyLoaded
        Const sFUNC_NAME As String = "StrategyLoaded"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Return mcolStrategies.ContainsKey(OTUtility2008.modAppUtils.AppPath & "\Strategies\" & sStrategy & ".ots")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as Strategy(name) but by full path, and the result is returned as the base type
    ''' CStrategyBlockBase.
    ''' </summary>
    Public Function GetStrategy(ByVal sPath As String) As CStrategyBlockBase
        Const sFUNC_NAME As String = "GetStrategy"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            If mcolStrategies.Contains(sPath) = False Then
                Throw New Exception("GetStrategy called with invalid strategy: " & sPath)
            Else
                Dim oStrategy As CStrategyMain = CType(mcolStrategies.Item(sPath), CStrategyMain)

                Return oStrategy
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Linear scan in path order that skips Nothing entries and returns the first strategy whose
    ''' UniqueID compares equal; it returns Nothing when none matches.
    ''' </summary>
    Public Function GetStrategyByUniqueId(ByVal sUniqueId As String) As CStrategyBlockBase Implements IStrategyManager.GetStrategyByUniqueId
        Const sFUNC_NAME As String = "GetStrategyByUniqueId"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            For Each oStrat As CStrategyMain In mcolStrategies.Values
                If Not oStrat Is Nothing Then
                    If oStrat.UniqueID.CompareTo(sUniqueId) = 0 Then
                        Return oStrat
                    End If
                End If
            Next

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Simple flag: the setter only stores the value, and nothing in this class acts on it.
    ''' </summary>
    Public Property BoostPriority() As Boolean
        Get
            Const sFUNC_NAME As String = "property Get BoostPriority"
            Dim sNativeExceptionInfo As String = String.Empty
            Try

                Return mbBoostPriority

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo) = True
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal bBoostPriority As Boolean)
            mbBoostPriority = bBoostPriority
        End Set
    End Property


End Class
