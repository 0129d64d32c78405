' Declares a trade-plan template that holds a long and a short plan. The template can be written
' to and restored from a binary stream, cloned, compared and validated. Calls that rebuild plans
' receive the stops collection and utility object as arguments.
Imports System.IO
Imports System.Runtime.InteropServices

<Guid("4559FFCB-3159-456D-9FF5-5993A27CDBB5")>
Public Interface ITradePlanTemplate
    Property TemplateName() As String

    Sub ToBinary(ByVal oWriter As BinaryWriter)

    ''' <summary>
    ''' BinaryReader reads values back in the order and types they were written, so FromBinary must
    ''' consume exactly what ToBinary wrote. Otherwise every later field in the stream is misread.
    ''' </summary>
    Sub FromBinary(ByVal sAccountName As String, ByVal sSymbol As String, _
                   ByVal sCountry As String, ByVal sExchange As String, _
                   ByVal nSymbolType As enuSymbolType, _
                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal colStops As SortedList, _
                   ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader)

    Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlanTemplate

    Function CompareTo(ByVal oTemplate As ITradePlanTemplate) As Integer

    Sub SetTradeInfo(ByVal sAccountName As String, ByVal fInitialQuantity As Single, _
                    ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                    ByVal nSymbolType As enuSymbolType, _
                    ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    Property LongPlan() As ITradePlan

    Property ShortPlan() As ITradePlan

    ''' <summary>
    ''' The Boolean result gives the verdict, and nError and sError are filled by reference.
    ''' </summary>
    Function Validate(ByVal oOrderSupport As IOrderSupport, ByRef nError As ITradePlan.enuValidationError, _
                      ByRef sError As String) As Boolean

    Function CopyLongPlan(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As Boolean

End Interface
