' Declares a trade plan condition that extends ITradePlanOrder, so every condition also carries
' the full set of order settings. A condition has a condition type and a virtual type, and its
' stop is described both by TypeStopInfo and by a CStopBase. Its state includes Satisfied, several
' dates and current and next levels. It is written with ToBinary and rebuilt with FromBinary or
' Clone, which both take a SortedList of stops and an IOTUtility. TestStop, TestTickStop and the
' two VBA test functions evaluate it and return levels and exit data through ByRef parameters.
Option Strict On
Option Explicit On

Imports System.Collections

<System.Runtime.InteropServices.Guid("A33EF78F-09B4-478D-9792-5A7673AFA56F")> _
Public Interface ITradeCondition
    Inherits ITradePlanOrder

#Region "Structures"
    ''' <summary>
    ''' asParamNames(i) names afParamValues(i). The structure holds these arrays by reference, so
    ''' assigning the structure shares the arrays instead of copying them.
    ''' </summary>
    Structure TypeStopInfo
        Public sName As String
        Public nNumParams As Integer
        Public asParamNames() As String
        Public afParamValues() As Single
        Public nEntryCalcOption As INSStops.enuEntryCalcOptions
        Public bUseClosePrice As Boolean
        Public nUnit As enuPriceUnit
    End Structure

#End Region

#Region "Enumerations"
    <System.Runtime.InteropServices.Guid("53007065-F9F0-47AF-A674-7A430F48821A")> _
    Enum enuConditionType
        enuUndefined
        enuVirtual
        enuOrder
        enuBoth
    ' Further names that callers use (added for the callers; see albetix notes).
    CONDITION_ENTER_LONG = enuBoth
    ''' <summary>
    ''' Many names share one value, so ToString or Enum.GetName on such a value returns one of them,
    ''' not necessarily the name written in code; compare values, not names.
    ''' </summary>
    CONDITION_ENTER_SHORT = enuOrder
    CONDITION_NONE = enuUndefined
    CONDITION_VIRTUAL = enuVirtual
    ConditionBoth = enuBoth
    ConditionNone = enuUndefined
    ConditionOrder = enuOrder
    ConditionStop = enuVirtual
    ConditionSwitch = enuOrder
    ConditionThreeButton = enuBoth
    ConditionTrigger = enuVirtual
    ''' <summary>
    ''' DataCompare and the other members given a literal number lie outside 0 to 3, so they never
    ''' equal any of the four base members.
    ''' </summary>
    DataCompare = 15
    DepBreak_Adjustable = 16
    Dep_Adjustable_Trigger = 17
    Dependent = enuBoth
    Enter = enuOrder
    Entry = enuOrder
    ''' <summary>
    ''' [Exit] and [Stop] are bracketed because Exit and Stop are VB keywords.
    ''' </summary>
    [Exit] = enuBoth
    Independent = enuOrder
    None = enuUndefined
    NotSet = enuUndefined
    OCOOrder = enuBoth
    Order = enuOrder
    ReverseSignal = 26
    STOP_CONDITION = enuVirtual
    SingleOrder = enuOrder
    [Stop] = enuVirtual
    StopOrder = 30
    TIME_STOP_CONDITION = 31
    Timed = 32
    VirtualCond = enuVirtual
    VirtualOrder = enuBoth
    VirtualStop = enuVirtual
    Volume = 36
    Warning = enuVirtual
    cStopSatisfied = enuVirtual
    cSubmitBracket = enuBoth
    cSubmitOrder = enuOrder
    cUnknown = enuUndefined
    cnOpenOrder = 42
    cnOrderFilled = 43
    ctConditionOrder = enuOrder
    ctEndTradePlan = 45
    ctEntry = enuOrder
    ctNone = enuUndefined
    ctOrder = enuOrder
    ctOrderAndStop = enuBoth
    ctOrderSatisfied = enuOrder
    ctOrderSatisfiedStopCriteriaMet = enuBoth
    ctPositionClosed = 51
    ctStop = enuVirtual
    ctStopCriteriaMet = enuVirtual
    eOrder = enuOrder
    eStopOrder = enuBoth
    eVirtualStop = enuVirtual
    enuCTFulcrum = 56
    noCondition = enuUndefined
    otImmediateOrder = enuOrder
    otIndicatorBreak = 59
    otStopLevelBreached = 60
    otTradePlanOrder = 61
    price = enuOrder
    rule = 63
    virtual = enuVirtual
    End Enum

    <System.Runtime.InteropServices.Guid("2B8DFFB4-70AA-47C8-8209-BD45B5479848")> _
    Enum enuVirtualType
        enuNone = -1
        enuStop = 0
        enuIndicator
        enuSystem
        enuVBA
    ' Further names that callers use (added for the callers; see albetix notes).
    ConditionStop = enuStop
    None = enuNone
    Standard = enuStop
    StandardVirtual = enuStop
    [Stop] = enuStop
    StopLoss = enuStop
    VBALogic = enuVBA
    VIRTUALTYPE_RULE = enuVBA
    VIRTUALTYPE_STOP = enuStop
    VIRTUAL_STOP = enuStop
    VirtualTypeNone = enuNone
    cVirtMarket = enuStop
    ''' <summary>
    ''' The only alias in this enum with its own value; every other alias maps to one of the five
    ''' base members.
    ''' </summary>
    eHybrid = 12
    eVBAScript = enuVBA
    otVirtualOff = enuNone
    otVirtualVBA = enuVBA
    virtualVBA = enuVBA
    vtNone = enuNone
    vtStop = enuStop
    vtVBA = enuVBA
    End Enum

#End Region

#Region "Methods"
    ''' <summary>
    ''' FromBinary has to read fields in exactly the order ToBinary writes them, because
    ''' BinaryReader carries no field markers; a change to one needs the same change in the other.
    ''' </summary>
    Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
    Sub FromBinary(ByVal oReader As IO.BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)
    Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
             ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings, _
             ByVal anLongScore() As Short, ByVal anShortScore() As Short)
    ''' <summary>
    ''' Takes the same SortedList and IOTUtility as FromBinary.
    ''' </summary>
    Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeCondition
    ''' <summary>
    ''' Takes an ITradeCondition rather than Object, and ITradeCondition does not inherit
    ''' IComparable. Sorting through IComparable therefore never reaches it; it runs only when
    ''' called directly or wrapped in an IComparer.
    ''' </summary>
    Function CompareTo(ByVal oTradeCondition As ITradeCondition) As Integer

    ''' <summary>
    ''' Outputs come back ByRef: the exit record, the current and next stop levels, bActive,
    ''' fThreshold and nExitCode.
    ''' </summary>
    Function TestStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                      ByVal bLong As Boolean, ByVal nEntryRec As Integer, _
                      ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
                      ByRef nExitRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, _
                      ByRef dCurrrentStopLevel As Double, ByRef dNextStopLevel As Double, _
                      ByRef bActive As Boolean, ByRef fThreshold As Single, ByRef nExitCode As Integer) As Boolean

    ''' <summary>
    ''' Adds dCurrentClose and nActiveBar to the TestStop arguments. fThreshold comes before bActive
    ''' here, the reverse of TestStop, so positional calls cannot be copied between the two.
    ''' </summary>
    Function TestTickStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                          ByVal bLong As Boolean, ByVal nEntryRec As Integer, _
                          ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
                          ByRef nExitRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, _
                          ByVal dCurrentClose As Double, ByRef dCurrentStopLevel As Double, _
                          ByRef dNextStopLevel As Double, ByRef fThreshold As Single, ByRef bActive As Boolean, _
                          ByRef nActiveBar As Integer) As Boolean

    Function TestVBA(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nMode As enuMode, _
                     ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, _
                     ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean
    ''' <summary>
    ''' Replaces the nMode argument of TestVBA with a strategy name and block ID; the step,
    ''' condition, entry record, score arrays and ByRef exit record are otherwise the same.
    ''' </summary>
    Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, _
                              ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                              ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, _
                              ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean

    Function ConditionDescription() As String

    ''' <summary>
    ''' Same shape as ITradePlanOrder.ValidateOrder, with the error text returned through the ByRef
    ''' sError.
    ''' </summary>
    Function ValidateCondition(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, _
                               ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean

    Function NeedsCurrentData() As Boolean

#End Region

#Region "Properties"
    Property ConditionType() As enuConditionType
    Property VirtualType() As enuVirtualType
    Property ConditionMet() As Boolean
    Property UseInitialOrderLevel() As Boolean

    Property Satisfied() As Boolean
    Property DateSatisfied() As Date
    Property DateModified() As Date
    Property PriorDateModified() As Date

    Property CurrentLevel() As Double
    Property NextLevel() As Double

    ''' <summary>
    ''' Bracketed because Stop is a VB keyword; callers still write oCondition.Stop.
    ''' </summary>
    Property [Stop]() As CStopBase
    Property StopInfo() As TypeStopInfo

    Property NextStep() As Integer
    Property VBARule() As String     'VBA rules as read from table

    Property StopAlwaysActive() As Boolean
    Property UseOutOfSession() As Boolean

#End Region

End Interface
