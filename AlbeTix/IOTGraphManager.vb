' Declares the owner of the graphs on one picture. It adds graphs to a chart zone, deletes them,
' creates and deletes system plots, and exposes the selected graph and the graph mode. Its mouse,
' key and double-click members take only picture coordinates, without the rectangle that
' IOTGraph's handlers receive.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("D0FC336D-37CF-4BDB-A376-B4E4C152758C")> _
    Public Interface IOTGraphManager

        Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone)
        ''' <summary>
        ''' The graph is passed ByRef as Object, so the callee may change the caller's variable.
        ''' </summary>
        Sub DeleteGraph(ByRef oGraph As Object)
        ''' <summary>
        ''' Besides the data and bar size, this takes a ProgId string and a child object and returns
        ''' an IOTSystemPlotEx.
        ''' </summary>
        Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx
        Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx)

        ReadOnly Property SelectedGraph() As IOTGraph
        ReadOnly Property OTPicture() As IOTPicture
        Property GraphMode() As enuPCDGraphMode

        Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean
        Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
        Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
        Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean

    End Interface
