Option Strict Off
Option Explicit On

''' <summary>
''' The equity curve of a Strategy Finder run: drawn like a portfolio-simulation equity curve (the
''' chart's data as a line), in the first colour of its own settings.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawStrategyFinderCurveClassId)> _
Public Class CDrawStrategyFinderCurve
    Inherits CDrawEquityCurve

    Public Sub New()
        MyBase.New(1, Nothing)
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuGraphTypeStrategyFinderCurve
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Strategy Finder Curve"
        End Get
    End Property

End Class
