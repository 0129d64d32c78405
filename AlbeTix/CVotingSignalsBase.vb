' Adapts the INSVotingSignals interface onto an abstract class, so concrete voting-signal classes
' override only ordinary public members. Each interface member is handled in one of two ways. Some
' have a private forwarder in the region below that calls a same-named member. The rest are
' satisfied directly by a MustOverride declaration that carries an Implements clause. Where the
' interface passes INSDP or INSVotingSignals but the overridable member takes CNSDPBase or
' CVotingSignalsBase, the forwarder relies on Option Strict Off to narrow the argument at run
' time. VotedFilter alone goes through a wrapper that catches and logs exceptions.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Derived classes must supply every MustOverride member. Country, Symbol, GetOrders, TickCount and
''' the other forwarder targets not declared in this class are resolved from CVoteLineBase or
''' elsewhere, so changing what the interface reports for them means changing those members.
''' </summary>
Public MustInherit Class CVotingSignalsBase
    Inherits CVoteLineBase
    Implements INSVotingSignals

#Region "   Implements INSVotingSignals"

    '/***********************************************************************************************
    '*   INSVotingSignals Implementation
    '***********************************************************************************************/
    Private ReadOnly Property INSVotingSignals_Country() As String Implements INSVotingSignals.Country
        Get
            ' Country, Exchange, Symbol and SymbolType are read-only on the interface and simply
            ' return the same-named members, which this class does not declare itself.
            INSVotingSignals_Country = Country
        End Get
    End Property
    Private ReadOnly Property INSVotingSignals_Exchange() As String Implements INSVotingSignals.Exchange
        Get
            INSVotingSignals_Exchange = Exchange
        End Get
    End Property
    ''' <summary>
    ''' atOrders stays ByRef through the forwarder, so if GetOrders resizes or replaces the array,
    ''' the interface caller receives the new array, not just in-place element changes.
    ''' </summary>
    Private Function INSVotingSignals_GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer Implements INSVotingSignals.GetOrders
        INSVotingSignals_GetOrders = GetOrders(nPeriodicity, nCompression, atOrders)
    End Function
    Private Function INSVotingSignals_NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumOrders
        INSVotingSignals_NumOrders = NumOrders(nPeriodicity, nCompression)
    End Function
    Private Function INSVotingSignals_NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumVotedSignals
        INSVotingSignals_NumVotedSignals = NumVotedSignals(nPeriodicity, nCompression)
    End Function
    Private ReadOnly Property INSVotingSignals_Symbol() As String Implements INSVotingSignals.Symbol
        Get
            INSVotingSignals_Symbol = Symbol
        End Get
    End Property
    Private ReadOnly Property INSVotingSignals_SymbolType() As enuSymbolType Implements INSVotingSignals.SymbolType
        Get
            INSVotingSignals_SymbolType = SymbolType
        End Get
    End Property
    ''' <summary>
    ''' All four output arrays are forwarded ByRef for the same reason, so the implementation can
    ''' resize them and the caller sees the resized arrays along with the integer result.
    ''' </summary>
    Private Function INSVotingSignals_VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVotingSignals.VotedSignals
        INSVotingSignals_VotedSignals = VotedSignals(nPeriodicity, nCompression, anSig, anRec, anLongScore, anShortScore)
    End Function
    ''' <summary>
    ''' TSTATS is passed ByRef, so whatever VotedStatistics writes into it, including a replacement
    ''' value, reaches the interface caller directly.
    ''' </summary>
    Private Sub INSVotingSignals_VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef TSTATS As TSTATS) Implements INSVotingSignals.VotedStatistics
        VotedStatistics(nPeriodicity, nCompression, TSTATS)
    End Sub
    ''' <summary>
    ''' AddFilter and AddSystem receive a record or signal count alongside ByRef arrays; the
    ''' forwarder performs no bounds check, so matching the count to the array length is left to the
    ''' override.
    ''' </summary>
    Private Sub INSVotingSignals_AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean) Implements INSVotingSignals.AddFilter
        AddFilter(nPeriodicity, nCompression, sName, sShortName, lNumRec, abLong, abShort)
    End Sub
    Private Sub INSVotingSignals_AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer) Implements INSVotingSignals.AddSystem
        AddSystem(nPeriodicity, nCompression, sSystem, bPassed, bForced, lColor, lNumSignals, anSig, anRec)
    End Sub
    Private Sub INSVotingSignals_AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer) Implements INSVotingSignals.AddSystemRange
        AddSystemRange(nPeriodicity, nCompression, sSystem, bPassed, bForced, lColor, lStartRec, lNumRec, anSig)
    End Sub
    ''' <summary>
    ''' The interface supplies oDP as INSDP, but CalcTrackStatistics takes CNSDPBase. With Option
    ''' Strict Off the argument is narrowed at run time, so an INSDP object that is not a CNSDPBase
    ''' raises InvalidCastException here before the override runs, while Nothing passes through. The
    ''' same applies to CalcVotedStatistics, the three Convert forwarders, SaveOrders and
    ''' SignalStatistics.
    ''' </summary>
    Private Sub INSVotingSignals_CalcTrackStatistics(ByVal oDP As INSDP, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer) Implements INSVotingSignals.CalcTrackStatistics
        CalcTrackStatistics(oDP, oSymbol, oProfitData, nPeriodicity, nCompression, nIndex, lRec, lBegBT, lLenBT, lBegFT, lLenFT)
    End Sub
    Private Sub INSVotingSignals_CalcVotedStatistics(ByVal oDP As INSDP, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings) Implements INSVotingSignals.CalcVotedStatistics
        CalcVotedStatistics(oDP, oSymbol, oProfitData, nPeriodicity, nCompression, lRec, lBegBT, lLenBT, lBegFT, lLenFT, bAllStrategies, tAnalyzeSettings)
    End Sub
    ''' <summary>
    ''' The override returns CVotingSignalsBase, which implements INSVotingSignals, so this is a
    ''' widening conversion that needs no run-time check.
    ''' </summary>
    Private ReadOnly Property INSVotingSignals_ChildSignals(ByVal nIndex As Integer) As INSVotingSignals Implements INSVotingSignals.ChildSignals
        Get
            INSVotingSignals_ChildSignals = ChildSignals(nIndex)
        End Get
    End Property
    Private Sub INSVotingSignals_ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP) Implements INSVotingSignals.ConvertFilters
        ConvertFilters(nPeriodicity, nCompression, oDPFrom, oDPTo)
    End Sub
    Private Sub INSVotingSignals_ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP) Implements INSVotingSignals.ConvertTracks
        ConvertTracks(nPeriodicity, nCompression, oDPFrom, oDPTo)
    End Sub
    Private Sub INSVotingSignals_ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions) Implements INSVotingSignals.ConvertVoteLine
        ConvertVoteLine(nPeriodicity, nCompression, oDPFrom, oDPTo, oSymbolTo, tCommissions)
    End Sub
    ''' <summary>
    ''' oSignals arrives as INSVotingSignals, but the override accepts only CVotingSignalsBase.
    ''' Copying into an interface implementation from another class hierarchy therefore fails with
    ''' InvalidCastException at this call.
    ''' </summary>
    Private Sub INSVotingSignals_CopyTo(ByVal oSignals As INSVotingSignals, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilters As Boolean) Implements INSVotingSignals.CopyTo
        CopyTo(oSignals, bTracks, bVote, bFilters)
    End Sub
    ''' <summary>
    ''' GetSignals and GetStrategySignals return the class type from their overrides; the result is
    ''' widened to the interface, and a Nothing result is returned as Nothing.
    ''' </summary>
    Private Function INSVotingSignals_GetSignals(ByVal sUniqueId As String) As INSVotingSignals Implements INSVotingSignals.GetSignals
        INSVotingSignals_GetSignals = GetSignals(sUniqueId)
    End Function
    Private Function INSVotingSignals_GetStrategySignals(ByVal sStrategy As String) As INSVotingSignals Implements INSVotingSignals.GetStrategySignals
        INSVotingSignals_GetStrategySignals = GetStrategySignals(sStrategy)
    End Function
    Private Sub INSVotingSignals_SaveOrders(ByVal oDP As INSDP, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings) Implements INSVotingSignals.SaveOrders
        SaveOrders(oDP, sProfileName, nPeriodicity, nCompression, tAnalyzeSettings)
    End Sub
    Private Sub INSVotingSignals_SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumOrders As Integer, ByRef atOrders() As COrderStrategy) Implements INSVotingSignals.SetOrders
        SetOrders(nPeriodicity, nCompression, lNumOrders, atOrders)
    End Sub
    Private Sub INSVotingSignals_SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean) Implements INSVotingSignals.SetVotedFilter
        SetVotedFilter(nPeriodicity, nCompression, lNumRec, abLong, abShort)
    End Sub
    ''' <summary>
    ''' SetVoteLine, SetVoteLineRange and SetVoteLineSource forward their arrays ByRef, so any
    ''' change an override makes to the arrays, including replacing them, is visible to the original
    ''' caller.
    ''' </summary>
    Private Sub INSVotingSignals_SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) Implements INSVotingSignals.SetVoteLine
        SetVoteLine(nPeriodicity, nCompression, lNumSignals, anSig, anRec, anLongScore, anShortScore)
    End Sub
    Private Sub INSVotingSignals_SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) Implements INSVotingSignals.SetVoteLineRange
        SetVoteLineRange(nPeriodicity, nCompression, lStartRec, lNumRec, anSig, anLongScore, anShortScore)
    End Sub
    Private Sub INSVotingSignals_SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef asSource() As String) Implements INSVotingSignals.SetVoteLineSource
        SetVoteLineSource(nPeriodicity, nCompression, lNumSignals, asSource)
    End Sub
    Private Sub INSVotingSignals_SignalStatistics(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef TSTATS As TSTATS) Implements INSVotingSignals.SignalStatistics
        SignalStatistics(oDP, nPeriodicity, nCompression, dDate, bAllStrategies, TSTATS)
    End Sub
    ''' <summary>
    ''' TrackFilter returns an integer and also writes both filter names and the long and short
    ''' arrays back through ByRef parameters straight to the interface caller.
    ''' </summary>
    Private Function INSVotingSignals_TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sFilterShortName As String, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer Implements INSVotingSignals.TrackFilter
        INSVotingSignals_TrackFilter = TrackFilter(nPeriodicity, nCompression, nIndex, sFilterName, sFilterShortName, abLong, abShort)
    End Function
    ''' <summary>
    ''' TrackSignals and TrackSignalsRange write the system name, both flags, the system periodicity
    ''' and compression, the signal arrays and the color back through ByRef parameters in addition
    ''' to the returned integer.
    ''' </summary>
    Private Function INSVotingSignals_TrackSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lColor As Integer) As Integer Implements INSVotingSignals.TrackSignals
        INSVotingSignals_TrackSignals = TrackSignals(nPeriodicity, nCompression, nIndex, sSystemName, bPassed, bForced, nSystemPeriodicity, nSystemCompression, anSig, anRec, lColor)
    End Function
    Private Function INSVotingSignals_TrackSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef lColor As Integer) As Integer Implements INSVotingSignals.TrackSignalsRange
        INSVotingSignals_TrackSignalsRange = TrackSignalsRange(nPeriodicity, nCompression, nIndex, lStartRec, lNumRec, sSystemName, bPassed, bForced, nSystemPeriodicity, nSystemCompression, anSig, lColor)
    End Function
    ''' <summary>
    ''' This member is Public and named VotedFilter1 because a MustOverride VotedFilter with the
    ''' same signature is declared below. It is the only interface member wrapped in exception
    ''' handling.
    ''' </summary>
    Public Function VotedFilter1(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer Implements INSVotingSignals.VotedFilter
        Dim sNativeInfo As String = String.Empty
        Try
            VotedFilter1 = VotedFilter(nPeriodicity, nCompression, abLong, abShort)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' FilterNativeException runs as an exception filter before the stack unwinds; if it
            ' returns False, the exception propagates unchanged. When the exception is caught, Err
            ' mirrors it, the log receives its stack plus sNativeInfo, and the function returns 0
            ' because VotedFilter1 is never assigned on that path.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Private Function INSVotingSignals_VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVotingSignals.VotedSignalsRange
        INSVotingSignals_VotedSignalsRange = VotedSignalsRange(nPeriodicity, nCompression, lStartRec, lNumRec, anSig, anLongScore, anShortScore)
    End Function
    Private Function INSVotingSignals_VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer Implements INSVotingSignals.VotedSignalsSource
        INSVotingSignals_VotedSignalsSource = VotedSignalsSource(nPeriodicity, nCompression, asSource)
    End Function

    ''' <summary>
    ''' TickCount is an indexed property keyed by periodicity and compression. The getter and setter
    ''' both pass the same pair through, so reads and writes reach the identically keyed TickCount
    ''' member.
    ''' </summary>
    Private Property INSVotingSignals_TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.TickCount
        Get
            Return TickCount(nPeriodicity, nCompression)
        End Get
        Set(ByVal Value As Integer)
            TickCount(nPeriodicity, nCompression) = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Default makes obj(nIndex) shorthand for ChildSignals. The property is read-write, so
    ''' overrides must also provide a setter, even though the interface forwarder above only reads
    ''' it.
    ''' </summary>
    Default Public MustOverride Property ChildSignals(ByVal nIndex As Integer) As CVotingSignalsBase
    ''' <summary>
    ''' Members from here through VotedPassed carry their own Implements clauses, so an override in
    ''' a derived class satisfies the interface directly without any forwarder.
    ''' </summary>
    Public MustOverride Sub ClearFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSVotingSignals.ClearFilters
    Public MustOverride Sub ClearTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSVotingSignals.ClearTracks
    ''' <summary>
    ''' CopyTo, GetSignals, GetStrategySignals and ChildSignals use the class type instead of the
    ''' interface type. Interface callers therefore reach them only through the forwarders above.
    ''' </summary>
    Public MustOverride Sub CopyTo(ByVal oSignals As CVotingSignalsBase, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilters As Boolean)
    Public MustOverride Function GetSignals(ByVal sUniqueId As String) As CVotingSignalsBase
    Public MustOverride Function GetStrategySignals(ByVal sStrategy As String) As CVotingSignalsBase
    ''' <summary>
    ''' GetSignalsEx has neither an Implements clause nor a forwarder, so it is callable only
    ''' through a CVotingSignalsBase reference, never through INSVotingSignals.
    ''' </summary>
    Public MustOverride Function GetSignalsEx(ByVal sUniqueId As String, ByVal nMaxLevelDeep As Integer) As CVotingSignalsBase
    Public MustOverride ReadOnly Property HasFilters() As Boolean Implements INSVotingSignals.HasFilters
    Public MustOverride ReadOnly Property HasTracks() As Boolean Implements INSVotingSignals.HasTracks
    Public MustOverride ReadOnly Property HasVote() As Boolean Implements INSVotingSignals.HasVote
    ''' <summary>
    ''' NumChildSignals is read-write on the interface as well, so overrides must implement both
    ''' accessors.
    ''' </summary>
    Public MustOverride Property NumChildSignals() As Integer Implements INSVotingSignals.NumChildSignals
    Public MustOverride Function NumFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumFilters
    Public MustOverride Function NumTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumTracks
    Public MustOverride Sub SetCountry(ByVal sCountry As String) Implements INSVotingSignals.SetCountry
    Public MustOverride Sub SetExchange(ByVal sExchange As String) Implements INSVotingSignals.SetExchange
    Public MustOverride Sub SetSymbol(ByVal sSymbol As String) Implements INSVotingSignals.SetSymbol
    Public MustOverride Sub SetSymbolType(ByVal nSymbolType As enuSymbolType) Implements INSVotingSignals.SetSymbolType
    Public MustOverride Sub SetTrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef tSysStats As TypeSysStats) Implements INSVotingSignals.SetTrackStatistics
    Public MustOverride Sub SetVotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef TSTATS As TSTATS) Implements INSVotingSignals.SetVotedStatistics
    Public MustOverride Sub TrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef TSTATS As TypeSysStats) Implements INSVotingSignals.TrackStatistics
    Public MustOverride ReadOnly Property UniqueId() As String Implements INSVotingSignals.UniqueId
    Public MustOverride Sub UpdateTrackIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal nIndex As Integer, ByVal bPassed As Boolean, ByVal bForced As Boolean) Implements INSVotingSignals.UpdateTrackIndex
    Public MustOverride Property VotedPassed() As Boolean Implements INSVotingSignals.VotedPassed

    ''' <summary>
    ''' Members from here through VotedSignalsSource have no Implements clause; each is the target
    ''' of a forwarder in the region above. Changing a signature here breaks that forwarder at
    ''' compile time rather than at run time.
    ''' </summary>
    Public MustOverride Sub AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
    Public MustOverride Sub AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer)
    Public MustOverride Sub AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer)
    ''' <summary>
    ''' These overrides take CNSDPBase where the interface passes INSDP, so the run-time narrowing
    ''' described at the CalcTrackStatistics forwarder has already happened before override code
    ''' runs.
    ''' </summary>
    Public MustOverride Sub CalcTrackStatistics(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer)
    Public MustOverride Sub CalcVotedStatistics(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
    Public MustOverride Sub ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase)
    Public MustOverride Sub ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase)
    Public MustOverride Sub ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions)
    Public MustOverride Sub SaveOrders(ByVal oDP As CNSDPBase, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
    Public MustOverride Sub SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumOrders As Integer, ByRef atOrders() As COrderStrategy)
    Public MustOverride Sub SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
    Public MustOverride Sub SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
    Public MustOverride Sub SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
    Public MustOverride Sub SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef asSource() As String)
    Public MustOverride Sub SignalStatistics(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef TSTATS As TSTATS)
    Public MustOverride Function TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sFilterShortName As String, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
    Public MustOverride Function TrackSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lColor As Integer) As Integer
    Public MustOverride Function TrackSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef lColor As Integer) As Integer
    ''' <summary>
    ''' VotedFilter has no interface link of its own. Interface callers reach it only through
    ''' VotedFilter1, which logs any filtered exception and then returns 0.
    ''' </summary>
    Public MustOverride Function VotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
    Public MustOverride Function VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
    Public MustOverride Function VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer

    ''' <summary>
    ''' ToBinary and FromBinary are not part of INSVotingSignals and are reachable only through the
    ''' class type. FromBinary receives none of ToBinary's flags or depth, so those choices are not
    ''' passed to it separately.
    ''' </summary>
    Public MustOverride Sub ToBinary(ByVal oBin As IO.BinaryWriter, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal nDepth As Integer)
    Public MustOverride Sub FromBinary(ByVal oBin As IO.BinaryReader)

End Class
