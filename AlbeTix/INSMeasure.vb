' A named measure with indexed Single parameters and positive and negative thresholds. Its
' Transform receives a data object, an INSIndicatorLib, an end record and a last trade date, and
' hands fValue and fMaxValue back ByRef alongside a Boolean.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("51C85B9C-E167-4F47-9AF4-73021A0BE9D8")> _
Public Interface INSMeasure
    ReadOnly Property Name() As String
    ReadOnly Property DisplayName() As String
    ''' <summary>
    ''' Parameter is the default property, so obj(n) reads or sets parameter n, with n a Short.
    ''' </summary>
    Default Property Parameter(ByVal nParameter As Short) As Single
    ReadOnly Property PositiveThreshold() As Single
    ReadOnly Property NegativeThreshold() As Single

    Function Transform(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal nEndRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTradeDate As System.DateTime, ByRef fValue As Single, ByRef fMaxValue As Single) As Boolean

    Sub Dispose()
End Interface
