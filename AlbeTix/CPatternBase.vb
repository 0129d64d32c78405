Option Strict Off
Option Explicit On

''' <summary>
''' Base of the chart patterns the pattern engine looks for; TypePatternResult is one find.
''' </summary>
Public MustInherit Class CPatternBase
    Public Structure TypePatternResult
        Dim nStartRec As Integer
        Dim nEndRec As Integer
        Dim nDirection As enuPatternDirection
    End Structure
End Class
