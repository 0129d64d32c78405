' Declares one step of a trade plan: a list of conditions managed by add and remove calls, with a
' quantity share, direction, start and completion state and dates, binary persistence, cloning,
' comparison and validation.
Imports System.IO
Imports System.Runtime.InteropServices

<Guid("BC135A3E-BFDD-4E74-A2D7-1E182BAF0246")>
Public Interface ITradeStep
    Sub ToBinary(ByVal oWriter As BinaryWriter)

    ''' <summary>
    ''' FromBinary must read in the order and types ToBinary writes, since BinaryReader has no field
    ''' markers.
    ''' </summary>
    Sub FromBinary(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)

    Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeStep

    Function CompareTo(ByVal oTradeStep As ITradeStep) As Integer

    Sub AddCondition(ByVal oCondition As ITradeCondition)

    Sub RemoveCondition(ByVal oCondition As ITradeCondition)

    Sub RemoveConditionByIndex(ByVal nIndex As Integer)

    Sub RemoveAllConditions()

    Function HasFilledOrder() As Boolean

    Function HasSubmittedOrder() As Boolean

    ''' <summary>
    ''' The Boolean result gives the verdict, and sError returns a message by reference.
    ''' </summary>
    Function Validate(ByVal nCurrentStep As Integer, ByVal nTotalSteps As Integer, _
                      ByVal bPaperBased As Boolean, ByVal bOmniPilot As Boolean, _
                      ByVal bRequireBrokerStop As Boolean, _
                      ByVal sSymbol As String, ByVal sExchange As String, ByRef sError As String) As Boolean

    Function Description() As String

    ReadOnly Property NumConditions() As Integer

    ReadOnly Property Conditions() As ITradeCondition()

    ''' <summary>
    ''' As the Default property, oStep(n) reads ConditionByIndex(n).
    ''' </summary>
    Default ReadOnly Property ConditionByIndex(ByVal nIndex As Integer) As ITradeCondition

    Property QuantityPercent() As Single

    Property IsLong() As Boolean

    Property Started() As Boolean

    Property Completed() As Boolean

    Property StartDate() As Date

    Property CompletedDate() As Date

End Interface
