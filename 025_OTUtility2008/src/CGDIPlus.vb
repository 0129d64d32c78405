Option Strict Off
Option Explicit On

''' <summary>
''' Draws a chart picture with GDI+ onto a control and manages the graphs on it (IOTGraphManager):
''' the chart control hands it the control, adds and removes its graphs, asks it to render and
''' resize, passes it the mouse and keys, and hears when a render is complete or the crosshairs move.
''' </summary>
Public Class CGDIPlus
    Implements IOTGraphManager

    Public Event RenderComplete()
    Public Event DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean)

    Private moControl As Control
    Private moGraphics As Graphics
    Private ReadOnly mcolGraphs As New List(Of KeyValuePair(Of IOTGraph, enuPCDChartZone))
    Private moSelectedGraph As IOTGraph
    Private mnGraphMode As enuPCDGraphMode

    Public Sub Initialize(ByVal oControl As Control)
        moControl = oControl
    End Sub

    ''' <summary>The Graphics to draw into during a paint or print (Nothing: draw onto the control).</summary>
    Public Property GraphicsObject() As Graphics
        Get
            Return moGraphics
        End Get
        Set(ByVal value As Graphics)
            moGraphics = value
        End Set
    End Property

    Public Sub Render()
        Throw New NotImplementedException()
    End Sub

    Public Sub Resize()
        Throw New NotImplementedException()
    End Sub

    Public Sub Terminate()
        mcolGraphs.Clear()
        moSelectedGraph = Nothing
        moGraphics = Nothing
        moControl = Nothing
    End Sub

#Region "IOTGraphManager"

    ''' <summary>Puts oGraph on the picture, in chart zone nChartZone.</summary>
    Public Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        mcolGraphs.Add(New KeyValuePair(Of IOTGraph, enuPCDChartZone)(oGraph, nChartZone))
    End Sub

    ''' <summary>Takes oGraph off the picture (and out of the selection).</summary>
    Public Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Dim oTarget As Object = oGraph
        mcolGraphs.RemoveAll(Function(o) o.Key Is oTarget)
        If moSelectedGraph Is oTarget Then moSelectedGraph = Nothing
    End Sub

    Public Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        Throw New NotImplementedException()
    End Function

    Public Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Return moSelectedGraph
        End Get
    End Property

    Public ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
        Get
            Return mnGraphMode
        End Get
        Set(ByVal value As enuPCDGraphMode)
            mnGraphMode = value
        End Set
    End Property

    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        Throw New NotImplementedException()
    End Function

    Public Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        Throw New NotImplementedException()
    End Function

    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
        Throw New NotImplementedException()
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
        Throw New NotImplementedException()
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
        Throw New NotImplementedException()
    End Function

#End Region

End Class
