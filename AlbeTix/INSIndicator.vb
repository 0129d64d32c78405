' Declares an indicator that reports its type, plots from an INSDP through an indicator library
' into a system plot and a vote line, and can hand back entry-filter data.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("9C6DABEE-0D93-4041-BF3E-783F6E2D8586")> _
Public Interface INSIndicator

    ReadOnly Property IndicatorType() As enuIndicatorType

    Sub Plot(ByVal oDP As INSDP, _
             ByVal oIndicators As INSIndicatorLib, _
             ByVal oPlot As IOTSystemPlot, ByVal oSignals As INSVoteLine)

    ''' <summary>
    ''' Fills the long and short Single arrays ByRef and sets bSeperateArrays ByRef; the Boolean
    ''' result is separate from that flag.
    ''' </summary>
    Function GetEntryFilterData(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByRef afLongIndicator As Single(), _
                                ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean

End Interface
