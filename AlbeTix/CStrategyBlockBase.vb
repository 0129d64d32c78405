' Abstract base for strategy blocks that presents each block through the INSStrategyBlock and
' IOTVBAScriptNotify interfaces and supplies default behaviour for the optional members. Interface
' calls land in private explicit implementations, which forward to the public overridable or
' MustOverride members that take concrete class types, passing Nothing for the voting-result
' argument the interface does not carry. Derived blocks share the identifier, dirty flag and
' settings date held in protected fields, and the read-only properties return those fields. Most
' default members wrap their body in a Try whose When filter asks modOTError.FilterNativeException
' whether to catch, and caught exceptions are logged and swallowed rather than rethrown.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports dao
Imports JetOleDb

Public MustInherit Class CStrategyBlockBase
    Implements INSStrategyBlock
    Implements IOTVBAScriptNotify
    Implements IDisposable

    ''' <summary>
    ''' The base holds nothing to release; blocks that hold resources override this.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Arguments are matched by position, so AddStrategyFinderParameters supplies the display
    ''' maximum as the fifth argument and the increment as the sixth.
    ''' </summary>
    Public Delegate Sub DelegateAddStrategyFinderParameter(ByVal asParam() As String, ByVal nType As enuFieldType, ByVal bDisplayValues As Boolean, ByVal fDisplayMin As Single, ByVal fDisplayMay As Single, ByVal fDisplayIncrement As Single) ' Add Strategy Finder Parameters to list of properties

    ' Common variables
    Protected mdelAddParam As DelegateAddStrategyFinderParameter        ' address of procedure to call to set parameters
    ''' <summary>
    ''' Returned by UniqueID and written into element 1 of every parameter array sent through
    ''' mdelAddParam, which tags each reported parameter with this block's identifier.
    ''' </summary>
    Protected msUniqueID As String
    ''' <summary>
    ''' Only read here, by Dirty; nothing in the base sets it, so derived blocks must raise and
    ''' clear it themselves.
    ''' </summary>
    Protected mbDirty As Boolean
    ''' <summary>
    ''' Returned by SettingsDate; it keeps the Date default until a derived class assigns it.
    ''' </summary>
    Protected mdSettingsDate As Date
    ''' <summary>
    ''' The base never creates or reads this list, so it is Nothing until a derived block assigns
    ''' it.
    ''' </summary>
    Protected mcolTimeframes As SortedList

    ''' <summary>
    ''' Starts at 0 and changes only through the VBAScriptNotifyUniqueID setter.
    ''' </summary>
    Private mnVBAScriptUniqueID As Integer = 0

    ''' <summary>
    ''' Derived blocks fill the supplied SortedList with their parameters; SetParameters is the
    ''' matching call that reads values back from such a list.
    ''' </summary>
    Public MustOverride Sub GetParameterList(ByVal colList As SortedList)
    Public MustOverride Sub SetParameters(ByVal colList As SortedList)
    Public MustOverride ReadOnly Property AcceptsMultipleConnections() As Boolean Implements INSStrategyBlock.AcceptsMultipleConnections
    ''' <summary>
    ''' Defaults to False, so a block may not end a strategy chain unless it overrides this.
    ''' </summary>
    Public Overridable ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                AllowedAsLastBlock = False
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                ' Entering the Catch block fills Err.Number and Err.Description from the
                ' exception; the text left in sNativeStack after the filter is appended to the
                ' logged stack, and the getter then returns the type's default because the
                ' exception is not rethrown.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Reached from the interface with oResult set to Nothing, so overrides must cope with a
    ''' missing result object; oVotedSignals is ByRef so an override may replace the signals object
    ''' and the caller receives the new one.
    ''' </summary>
    Public MustOverride Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oVotedSignals As CVotingSignalsBase)
    ''' <summary>
    ''' When called through INSStrategyBlock.ClickTrack, oResult is Nothing.
    ''' </summary>
    Public MustOverride Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    ''' <summary>
    ''' When called through INSStrategyBlock.ClickVote, oResult is Nothing.
    ''' </summary>
    Public MustOverride Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    Public MustOverride Sub DeleteSettings(ByVal sPath As String) Implements INSStrategyBlock.DeleteSettings
    Public MustOverride Function Description() As String Implements INSStrategyBlock.Description
    Public MustOverride Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean Implements INSStrategyBlock.EditSettings
    Public MustOverride Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
    Public MustOverride ReadOnly Property HasFilters() As Boolean Implements INSStrategyBlock.HasFilters
    Public MustOverride ReadOnly Property HasTracks() As Boolean Implements INSStrategyBlock.HasTracks
    Public MustOverride ReadOnly Property HasVote() As Boolean Implements INSStrategyBlock.HasVote
    Public MustOverride Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String) Implements INSStrategyBlock.LoadSettings
    ''' <summary>
    ''' Overload that receives an already open DAO database and OLE DB connection in addition to the
    ''' paths and password.
    ''' </summary>
    <CLSCompliant(False)>
    Public MustOverride Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection) Implements INSStrategyBlock.LoadSettings
    Public MustOverride Function LongDescription() As String Implements INSStrategyBlock.LongDescription
    Public MustOverride Function Name() As String Implements INSStrategyBlock.Name
    ''' <summary>
    ''' When called through INSStrategyBlock.Plot, oResult is Nothing and oPlot arrives as an
    ''' IOTSystemPlot converted to CSystemPlotExBase.
    ''' </summary>
    Public MustOverride Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    Public MustOverride Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean) Implements INSStrategyBlock.SaveSettings
    ''' <summary>
    ''' The arrays are ByRef and the interface forwarder passes its own ByRef arrays straight
    ''' through, so an override that reallocates them changes what the interface caller sees.
    ''' </summary>
    Public MustOverride Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    ''' <summary>
    ''' The default returns Nothing and leaves bValidParams as the caller passed it, so callers must
    ''' test the result for Nothing before indexing it.
    ''' </summary>
    Public Overridable Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oResults As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal bSystem As Boolean, ByRef bValidParams As Boolean) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            GetParametersOfRightClickedItem = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Defaults to True unless a derived block overrides it.
    ''' </summary>
    Public Overridable Function MechanicalExits() As Boolean Implements INSStrategyBlock.MechanicalExits
        Dim sNativeStack As String = String.Empty
        Try
            MechanicalExits = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Defaults to True, so a block is excluded from optimization unless it overrides this.
    ''' </summary>
    Public Overridable Function NoOptimization() As Boolean Implements INSStrategyBlock.NoOptimization
        Dim sNativeStack As String = String.Empty
        Try
            NoOptimization = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' The setter has no Try and stores any value, including Nothing, which the getter then returns
    ''' as is.
    ''' </summary>
    Public Overridable Property UniqueID() As String Implements INSStrategyBlock.UniqueID
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UniqueID = msUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msUniqueID = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to enuAITrainNone unless a derived block overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property Trainable() As enuAITrain Implements INSStrategyBlock.Trainable
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Trainable = enuAITrain.enuAITrainNone
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Dirty() As Boolean Implements INSStrategyBlock.Dirty
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dirty = mbDirty
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property SettingsDate() As Date Implements INSStrategyBlock.SettingsDate
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SettingsDate = mdSettingsDate
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Symbol() As String Implements INSStrategyBlock.Symbol
        ' Default processing if not overriden.
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The empty string is the default when a derived block does not bind itself to a
                ' symbol.
                Symbol = ""
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Timeframe() As Integer Implements INSStrategyBlock.Timeframe
        ' Default processing if not overriden.
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Zero is the default timeframe when a derived block does not override this.
                Timeframe = 0
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The default does nothing, so oStopInfo comes back untouched.
    ''' </summary>
    Public Overridable Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing assigns the result, so the default returns False and leaves every ByRef output as
    ''' the caller passed it.
    ''' </summary>
    Public Overridable Function CurrentOrderDetails(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Default no-op; blocks that store per-symbol results override this.
    ''' </summary>
    Public Overridable Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op; blocks that keep results override this.
    ''' </summary>
    Public Overridable Sub DeleteResultsNotInFL(ByVal sProfilePath As String)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op; the filter and path arguments are ignored here.
    ''' </summary>
    Public Overridable Sub DeleteResultsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op, like AcquireResultsDatabase; a block that opens a results database in one
    ''' should close it in the other.
    ''' </summary>
    Public Overridable Sub ReleaseResultsDatabase()
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op; the path is ignored.
    ''' </summary>
    Public Overridable Sub AcquireResultsDatabase(ByVal sResultsDB As String)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op for blocks without cached data.
    ''' </summary>
    Public Overridable Sub ResetCache()
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Reports one optimizer parameter through mdelAddParam after stamping it with this block's
    ''' identifier; it has no effect while mdelAddParam is Nothing.
    ''' </summary>
    Public Sub AddStrategyFinderParameters(ByVal asParam() As String, ByVal nType As enuFieldType, ByVal bDisplayValues As Boolean, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal fDisplayIncrement As Single)
        ' Add Strategy Finder Parameters to list of properties
        Dim sNativeStack As String = String.Empty
        Try
            ' Exiting here avoids invoking a Nothing delegate, which would throw.
            If mdelAddParam Is Nothing Then Exit Sub

            ' Overwrites element 1 in the caller's array itself, since arrays are passed by
            ' reference; the array must have at least two elements or an IndexOutOfRangeException
            ' reaches the filter below.
            asParam(1) = msUniqueID
            ' Passes fDisplayMax positionally into the delegate's fifth parameter.
            mdelAddParam.Invoke(asParam, nType, bDisplayValues, fDisplayMin, fDisplayMax, fDisplayIncrement)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Explicit interface implementation that forwards to the overridable Analyze; it has no Try,
    ''' so exceptions from the override reach the interface caller.
    ''' </summary>
    Private Sub INSStrategyBlock_Analyze(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity,
                                         nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer,
                                         ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings,
                                         ByVal oSymbol As INSSymbol, ByRef oVotedSignals As INSVotingSignals) Implements INSStrategyBlock.Analyze
        ' With Option Strict Off this narrowing from INSVotingSignals to CVotingSignalsBase is
        ' checked at run time and throws InvalidCastException if the object is not a
        ' CVotingSignalsBase; oDP and its parameter type are converted the same way in the call
        ' below.
        Dim oVotingSignals As CVotingSignalsBase = oVotedSignals
        Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, Nothing, oVotingSignals)
        ' Copies back whatever Analyze left in the local, so a replaced signals object reaches the
        ' interface caller; without this step the replacement would be lost.
        oVotedSignals = oVotingSignals
    End Sub
    ''' <summary>
    ''' Forwards with oResult as Nothing; oDP and oSignals are narrowed to the class types at run
    ''' time, and a failed cast propagates because there is no Try here.
    ''' </summary>
    Private Sub INSStrategyBlock_ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType) Implements INSStrategyBlock.ClickTrack
        ClickTrack(nButton, nShift, sUniqueId, oDP, Nothing, oSignals, nPeriodicity, nCompression, sName, nType)
    End Sub
    ''' <summary>
    ''' The interface has no results argument and orders oSignals before nPeriodicity; the forwarder
    ''' reorders the arguments and passes Nothing for oResults, while bValidParams flows back ByRef.
    ''' </summary>
    Private Function INSStrategyBlock_GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSystem As Boolean, ByRef bValidParams As Boolean) As Single() Implements INSStrategyBlock.GetParametersOfRightClickedItem
        Return GetParametersOfRightClickedItem(sUniqueId, sName, nPeriodicity, nCompression, Nothing, oSignals, bSystem, bValidParams)
    End Function

    Private Sub INSStrategyBlock_ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String) Implements INSStrategyBlock.ClickVote
        ClickVote(nButton, nShift, sStrategyId, sBlockId, oDP, Nothing, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
    End Sub
    ''' <summary>
    ''' Straight pass-through; the ByRef arrays carry any reallocation by the override back to the
    ''' interface caller.
    ''' </summary>
    Private Sub INSStrategyBlock_SetTimeFrames(ByVal nNumPCs As Short, ByRef anSAPeriodicity() As enuPeriodicity, ByRef anSACompression() As Short) Implements INSStrategyBlock.SetTimeFrames
        SetTimeFrames(nNumPCs, anSAPeriodicity, anSACompression)
    End Sub

    ''' <summary>
    ''' Forwards with oResult as Nothing; oPlot is narrowed from IOTSystemPlot to CSystemPlotExBase
    ''' at run time.
    ''' </summary>
    Private Sub INSStrategyBlock_Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oSignals As INSVotingSignals, ByVal oPlot As IOTSystemPlot, ByVal oDisplaySettings As INSDisplaySettings) Implements INSStrategyBlock.Plot
        Plot(sUniqueId, sName, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, oSymbol, Nothing, oSignals, oPlot, oDisplaySettings)
    End Sub

    ''' <summary>
    ''' Forwards with oResult as Nothing; oStopInfo is narrowed from INSStopInfo to CStopInfoBase at
    ''' run time.
    ''' </summary>
    Private Sub INSStrategyBlock_GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal oStopInfo As INSStopInfo) Implements INSStrategyBlock.GetCurrentStops
        GetCurrentStops(sUniqueId, oDP, oSignals, Nothing, oStopInfo)
    End Sub

    ''' <summary>
    ''' Returns the overridable result, which is False unless a derived block overrides
    ''' CurrentOrderDetails; the ByRef outputs flow back to the interface caller.
    ''' </summary>
    Private Function INSStrategyBlock_CurrentOrderDetails(ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean Implements INSStrategyBlock.CurrentOrderDetails
        Return CurrentOrderDetails(oDP, oSignals, nPeriodicity, nCompression, dSignalDate, dEntryDate, nAdvisor, sClosestStop, fClosestStopLevel)
    End Function

    ''' <summary>
    ''' Defaults to the block's Name, so it follows whatever name the derived block reports.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Dim sNativeStack As String = String.Empty
            Try
                VBAScriptNotifyName = Name()
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Backed by mnVBAScriptUniqueID; the setter stores any value without checking it.
    ''' </summary>
    Public Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sNativeStack As String = String.Empty
            Try
                VBAScriptNotifyUniqueID = mnVBAScriptUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnVBAScriptUniqueID = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to medium priority unless a derived block overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Dim sNativeStack As String = String.Empty
            Try
                VBAScriptNotifyPriority = enumNotifyPriority.enuMedium
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default no-op when a VBA script is deleted.
    ''' </summary>
    Public Overridable Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op; the ByRef arrays are left as received.
    ''' </summary>
    Public Overridable Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op for the final change notification.
    ''' </summary>
    Public Overridable Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Default no-op; blocks that depend on compiled delegates override this.
    ''' </summary>
    Public Overridable Sub DelegatesUpdated(ByVal nCompileType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
End Class
