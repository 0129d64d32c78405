' Declares a trade plan's runtime state. Step records, stops and orders are added one at a time
' through the Add methods, and per-entry values are read back through indexed read-only
' properties. The state also holds counters, periodicity and compression, direction, the current
' step and condition, and flags for activity, existence and edit mode.
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("2B9EF2ED-B767-4ACE-ADD2-47BD1D3B6ECE")>
Public Interface ITradePlanState

    Sub AddStepRecord(ByVal nRec As Integer)

    ''' <summary>
    ''' Each stop is given as one set of values: index, step, abbreviation, level, whether it is
    ''' price based and its loss type.
    ''' </summary>
    Sub AddStop(ByVal nStopIndex As Integer, ByVal nStopStep As Integer, _
                ByVal sStopAbbrev As String, ByVal fStopLevel As Single, _
                ByVal bPriceBased As Boolean, ByVal bStopLossType As Boolean)

    ''' <summary>
    ''' An order takes a Double level, while a stop above takes a Single.
    ''' </summary>
    Sub AddOrder(ByVal nOrderIndex As Integer, ByVal nOrderStep As Integer, _
                 ByVal sOrderAbbrev As String, ByVal dOrderLevel As Double, _
                 ByVal bOrderError As Boolean, ByVal bOrderLossType As Boolean)

    Property Periodicity() As enuPeriodicity

    Property Compression() As Short

    Property LastEntryPrice() As Double

    Property LastOrderAbbrev() As String

    Property InitialError() As Boolean

    Property NumSteps() As Integer

    Property NumOrders() As Integer

    Property NumStops() As Integer

    Property IsLong() As Boolean

    Property Active() As Boolean

    Property Exists() As Boolean

    Property EditMode() As Boolean

    Property CurrentStep() As Integer

    Property CurrentCondition() As Integer

    ''' <summary>
    ''' As the Default property, an expression such as oState(n) reads OrderAbbrev(n).
    ''' </summary>
    Default ReadOnly Property OrderAbbrev(ByVal nIndex As Integer) As String

    ReadOnly Property OrderIndexes(ByVal nIndex As Integer) As Integer

    ReadOnly Property OrderLevel(ByVal nIndex As Integer) As Double

    ReadOnly Property OrderLossType(ByVal nIndex As Integer) As Boolean

    ReadOnly Property OrderError(ByVal nIndex As Integer) As Boolean

    ReadOnly Property StopAbbrev(ByVal nIndex As Integer) As String

    ReadOnly Property StopIndexes(ByVal nIndex As Integer) As Integer

    ReadOnly Property StopLevel(ByVal nIndex As Integer) As Double

    ReadOnly Property StopLossType(ByVal nIndex As Integer) As Boolean

    ReadOnly Property PriceBased(ByVal nIndex As Integer) As Boolean

    ReadOnly Property StepRecs(ByVal nIndex As Integer) As Integer

    ReadOnly Property OrderSteps(ByVal nIndex As Integer) As Integer

    ReadOnly Property StopSteps(ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Terminate is declared with no arguments or result, so any cleanup it performs is up to the
    ''' implementation.
    ''' </summary>
    Sub Terminate()

End Interface
