Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a chart picture with GDI+ onto a control (IOTPicture) and manages the graphs on it (IOTGraphManager):
''' the chart control hands it the control, adds and removes its graphs, asks it to render and
''' resize, passes it the mouse and keys, and hears when a render is complete or the crosshairs move.
''' </summary>
''' <remarks>
''' A render asks every graph to draw itself over the whole control (IOTGraph.Draw). The graphs draw
''' through OTPicture, in pixels or in the user units of a scale, straight onto the frame or into
''' buffers; the buffers a graph asks to be shown (DrawBuffer) are painted once all graphs have
''' drawn, back to front by the z-order each buffer was created with.
''' </remarks>
Public Class CGDIPlus
    Implements IOTGraphManager, IOTPicture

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

    ''' <summary>Draws every graph into a new frame and shows it on the control (or on GraphicsObject).</summary>
    Public Sub Render()
        If moControl Is Nothing Then Exit Sub
        Dim nWidth As Integer = moControl.ClientSize.Width, nHeight As Integer = moControl.ClientSize.Height
        If nWidth <= 0 Or nHeight <= 0 Then Exit Sub

        BeginFrame(nWidth, nHeight, moControl.BackColor)
        Try
            For Each oEntry As KeyValuePair(Of IOTGraph, enuPCDChartZone) In mcolGraphs.ToArray()
                oEntry.Key.Draw(0, 0, nWidth, nHeight, 0, 0)
            Next
        Finally
            EndFrame()
        End Try

        If Not moGraphics Is Nothing Then
            moGraphics.DrawImageUnscaled(Frame, 0, 0)
        ElseIf moControl.IsHandleCreated Then
            Using oGraphics As Graphics = moControl.CreateGraphics()
                oGraphics.DrawImageUnscaled(Frame, 0, 0)
            End Using
        End If
        RaiseEvent RenderComplete()
    End Sub

    ''' <summary>Fits the graphs to the control's new size.</summary>
    Public Sub Resize()
        If moControl Is Nothing Then Exit Sub
        For Each oEntry As KeyValuePair(Of IOTGraph, enuPCDChartZone) In mcolGraphs.ToArray()
            oEntry.Key.Move(0, 0, moControl.ClientSize.Width, moControl.ClientSize.Height)
        Next
    End Sub

    Public Sub Terminate()
        mcolGraphs.Clear()
        moSelectedGraph = Nothing
        moGraphics = Nothing
        moControl = Nothing
    End Sub

    ''' <summary>The crosshairs moved (the picture's SetCrossHairs); the chart control draws them.</summary>
    Private Sub CrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer)
        Dim bRefresh As Boolean
        RaiseEvent DrawCrosshairs(bVisible, lX, bRefresh)
        If bRefresh Then Call Invalidate()
    End Sub

    ''' <summary>Asks the control for a new paint (which renders); asked while a render runs, that render serves.</summary>
    Private Sub Invalidate()
        If Not moControl Is Nothing AndAlso mcolShown Is Nothing Then moControl.Invalidate()
    End Sub

#Region "IOTGraphManager"

    ''' <summary>Puts oGraph on the picture, in chart zone nChartZone, over the whole control.</summary>
    Public Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        mcolGraphs.Add(New KeyValuePair(Of IOTGraph, enuPCDChartZone)(oGraph, nChartZone))
        oGraph.Initialize(Me, Me, oGraph.DataObject)
        If Not moControl Is Nothing Then oGraph.Move(0, 0, moControl.ClientSize.Width, moControl.ClientSize.Height)
    End Sub

    ''' <summary>Takes oGraph off the picture (and out of the selection).</summary>
    Public Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Dim oTarget As Object = oGraph
        mcolGraphs.RemoveAll(Function(o) o.Key Is oTarget)
        If moSelectedGraph Is oTarget Then moSelectedGraph = Nothing
    End Sub

    ''' <summary>
    ''' A system plot (OTGraphs2008.CSystemPlot, reached by its name as COM's CreateObject would)
    ''' whose figures this manager draws: sProgId is the plotted object's ProgID, oChild the object.
    ''' </summary>
    Public Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        Dim oPlot As IOTSystemPlotEx
        oPlot = CType(Activator.CreateInstance(Type.GetType("OTGraphs2008.CSystemPlot, OTGraphs2008", True)), IOTSystemPlotEx)
        oPlot.Initialize(Me, oDP, nPeriodicity, nCompression, sCaption, nPlotType, enuPCDChartZone.enuChartZoneSystemPlot)
        oPlot.SetChild(oChild)
        oPlot.ProgID = sProgId
        oPlot.Name = sName
        Return oPlot
    End Function

    Public Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
        If Not oSystemPlot Is Nothing Then oSystemPlot.Terminate(False)
    End Sub

    Public ReadOnly Property SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Return moSelectedGraph
        End Get
    End Property

    Public ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            Return Me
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

    ''' <summary>The graphs, topmost (last added) first, with the size they are drawn at.</summary>
    Private Function GraphsTopFirst(ByRef fWidth As Single, ByRef fHeight As Single) As List(Of IOTGraph)
        Dim colGraphs As New List(Of IOTGraph)
        For Each oEntry As KeyValuePair(Of IOTGraph, enuPCDChartZone) In mcolGraphs
            colGraphs.Insert(0, oEntry.Key)
        Next
        If Not moControl Is Nothing Then fWidth = moControl.ClientSize.Width : fHeight = moControl.ClientSize.Height
        Return colGraphs
    End Function

    ''' <summary>The key goes to the graphs, topmost first, until one handles it.</summary>
    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        For Each oGraph As IOTGraph In GraphsTopFirst(0, 0)
            If oGraph.KeyDown(nKeyCode, nShift) Then moSelectedGraph = oGraph : Return True
        Next
        Return False
    End Function

    Public Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        Dim fWidth As Single, fHeight As Single
        For Each oGraph As IOTGraph In GraphsTopFirst(fWidth, fHeight)
            If oGraph.DblClick(fX, fY, 0, 0, fWidth, fHeight) Then moSelectedGraph = oGraph : Return True
        Next
        Return False
    End Function

    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
        Dim fWidth As Single, fHeight As Single
        For Each oGraph As IOTGraph In GraphsTopFirst(fWidth, fHeight)
            If oGraph.MouseDown(nButton, nShift, fX, fY, 0, 0, fWidth, fHeight) Then moSelectedGraph = oGraph : Return True
        Next
        Return False
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
        Dim fWidth As Single, fHeight As Single
        For Each oGraph As IOTGraph In GraphsTopFirst(fWidth, fHeight)
            If oGraph.MouseMove(nButton, nShift, fX, fY, 0, 0, fWidth, fHeight) Then Return True
        Next
        Return False
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
        Dim fWidth As Single, fHeight As Single
        For Each oGraph As IOTGraph In GraphsTopFirst(fWidth, fHeight)
            If oGraph.MouseUp(nButton, nShift, fX, fY, 0, 0, fWidth, fHeight) Then Return True
        Next
        Return False
    End Function

#End Region

    ' ---- The drawing surface (IOTPicture, also the manager's OTPicture) in device pixels, with scales that map
    ' user units (bars, prices) onto pixel rectangles, and buffers that keep what was drawn into them to paint it
    ' again, through the scale they are enabled with, whenever they are shown. ----

    ''' <summary>One drawing call kept in a buffer: it paints itself through a user-to-device mapping.</summary>
    Private Delegate Sub DrawCall(ByVal oGraphics As Graphics, ByVal oMap As CMap)

    ''' <summary>A buffer: its calls, its z-order and the scale it is drawn through.</summary>
    Private Class CBuffer
        Public ReadOnly colCalls As New List(Of DrawCall)
        Public nZOrder As enuZOrder
        Public nScale As Integer
        Public sDescription As String
    End Class

    ''' <summary>Maps user units to pixels for one scale (the identity for scale 0), clipping to its area.</summary>
    Private Class CMap
        Public tScale As TypeUserScale
        Public bIdentity As Boolean

        Public Function X(ByVal fX As Single) As Single
            If bIdentity Then Return fX
            With tScale
                If .tUserScale.fWidth = 0 Then Return .tDevScale.fOriginX
                Return .tDevScale.fOriginX + (fX - .tUserScale.fOriginX) * .tDevScale.fWidth / .tUserScale.fWidth
            End With
        End Function

        ''' <summary>User Y grows upward: the user origin is the bottom of the device rectangle.</summary>
        Public Function Y(ByVal fY As Single) As Single
            If bIdentity Then Return fY
            With tScale
                Dim dY0 As Double = Value(.tUserScale.fOriginY), dY1 As Double = Value(.tUserScale.fOriginY + .tUserScale.fHeight)
                If dY1 = dY0 Then Return .tDevScale.fOriginY + .tDevScale.fHeight
                Return CSng(.tDevScale.fOriginY + .tDevScale.fHeight - (Value(fY) - dY0) * .tDevScale.fHeight / (dY1 - dY0))
            End With
        End Function

        Public Function UserX(ByVal fDevX As Single) As Single
            If bIdentity Then Return fDevX
            With tScale
                If .tDevScale.fWidth = 0 Then Return .tUserScale.fOriginX
                Return .tUserScale.fOriginX + (fDevX - .tDevScale.fOriginX) * .tUserScale.fWidth / .tDevScale.fWidth
            End With
        End Function

        Public Function UserY(ByVal fDevY As Single) As Single
            If bIdentity Then Return fDevY
            With tScale
                Dim dY0 As Double = Value(.tUserScale.fOriginY), dY1 As Double = Value(.tUserScale.fOriginY + .tUserScale.fHeight)
                If .tDevScale.fHeight = 0 Then Return .tUserScale.fOriginY
                Dim dY As Double = dY0 + (.tDevScale.fOriginY + .tDevScale.fHeight - fDevY) * (dY1 - dY0) / .tDevScale.fHeight
                Return CSng(IIf(Log, Math.Exp(dY), dY))
            End With
        End Function

        Private ReadOnly Property Log() As Boolean
            Get
                Return tScale.bLogScale AndAlso tScale.tUserScale.fOriginY > 0 AndAlso tScale.tUserScale.fOriginY + tScale.tUserScale.fHeight > 0
            End Get
        End Property

        Private Function Value(ByVal fY As Double) As Double
            If Not Log Then Return fY
            Return Math.Log(Math.Max(fY, Single.Epsilon))
        End Function

        ''' <summary>The scale's device rectangle (Nothing for the identity: no clip).</summary>
        Public Function ClipRect() As RectangleF?
            If bIdentity Then Return Nothing
            With tScale.tDevScale
                Return New RectangleF(Math.Min(.fOriginX, .fOriginX + .fWidth), Math.Min(.fOriginY, .fOriginY + .fHeight), Math.Abs(.fWidth), Math.Abs(.fHeight))
            End With
        End Function
    End Class

    Private ReadOnly mcolScales As New Dictionary(Of Integer, TypeUserScale)
    Private ReadOnly mcolBuffers As New Dictionary(Of Integer, CBuffer)
    Private ReadOnly mcolZoneScales As New Dictionary(Of enuPCDChartZone, Integer)
    Private ReadOnly mcolCaptions As New Dictionary(Of enuPCDChartZone, String)
    Private ReadOnly mcolDefaults As New Dictionary(Of enuGraphType, Object)
    Private ReadOnly mcolTextures As New List(Of Image)
    Private mnNextHandle As Integer
    Private moCurrent As CBuffer
    Private mnDrawScale As Integer
    Private moFrame As Bitmap
    Private moFrameGraphics As Graphics
    Private mcolShown As List(Of CBuffer)
    Private moMeasure As Graphics
    Private moGraphFont As Object

    Private mfCurrentX As Single, mfCurrentY As Single
    Private mnDrawMode As enuPCDDrawMode, mnLineStyle As enuLineStyle, mnLineWidth As Short = 1
    Private mnTextAlign As Integer, mnFillColor As Integer, mnFillStyle As enuFillStyle
    Private mnBackColor As Integer = &HFFFFFF, mnForeColor As Integer
    Private mnMousePointer As Integer, mbPriceMagnet As Boolean, mbUseClip As Boolean, mbBufferDrawing As Boolean
    Private mnPriceScalePosition As enuPriceScalePosition
    Private ReadOnly mcolPalette As New Dictionary(Of enuPCDPalette, Integer)

    ''' <summary>The last frame drawn (Nothing before the first render).</summary>
    Public ReadOnly Property Frame() As Bitmap
        Get
            Return moFrame
        End Get
    End Property

    ''' <summary>Starts a frame of nWidth x nHeight pixels filled with oBackColor; shown buffers are collected until EndFrame.</summary>
    Public Sub BeginFrame(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal oBackColor As System.Drawing.Color)
        If moFrame Is Nothing OrElse moFrame.Width <> nWidth OrElse moFrame.Height <> nHeight Then
            If Not moFrame Is Nothing Then moFrame.Dispose()
            moFrame = New Bitmap(nWidth, nHeight)
        End If
        moFrameGraphics = Graphics.FromImage(moFrame)
        moFrameGraphics.Clear(oBackColor)
        mcolShown = New List(Of CBuffer)
    End Sub

    ''' <summary>Paints the buffers shown during the frame, back to front (in the order shown within one z-order).</summary>
    Public Sub EndFrame()
        Dim colShown As List(Of CBuffer) = mcolShown
        mcolShown = Nothing
        If Not colShown Is Nothing AndAlso Not moFrameGraphics Is Nothing Then
            For Each oBuffer As CBuffer In colShown.Select(Function(o, i) New With {.o = o, .i = i}).OrderBy(Function(p) p.o.nZOrder).ThenBy(Function(p) p.i).Select(Function(p) p.o)
                Paint(moFrameGraphics, oBuffer)
            Next
        End If
        If Not moFrameGraphics Is Nothing Then moFrameGraphics.Dispose()
        moFrameGraphics = Nothing
        ' Between renders (the crosshairs) drawing goes straight to the surface, not into the last buffer enabled.
        moCurrent = Nothing
    End Sub

    Private Sub Paint(ByVal oGraphics As Graphics, ByVal oBuffer As CBuffer)
        Dim oMap As CMap = MapOf(oBuffer.nScale)
        Dim oState As GraphicsState = oGraphics.Save()
        Dim oClip As RectangleF? = oMap.ClipRect()
        If oClip.HasValue Then oGraphics.SetClip(oClip.Value)
        For Each oCall As DrawCall In oBuffer.colCalls.ToArray()
            oCall(oGraphics, oMap)
        Next
        oGraphics.Restore(oState)
    End Sub

    Private Function MapOf(ByVal nScale As Integer) As CMap
        Dim oMap As New CMap
        oMap.bIdentity = Not mcolScales.TryGetValue(nScale, oMap.tScale)
        Return oMap
    End Function

    ''' <summary>
    ''' Keeps a drawing call in the enabled buffer, or draws it at once onto the frame (or the
    ''' manager's GraphicsObject outside a frame) through the draw scale.
    ''' </summary>
    Private Sub Draw(ByVal oCall As DrawCall)
        If Not moCurrent Is Nothing Then
            moCurrent.colCalls.Add(oCall)
            Exit Sub
        End If
        Dim oGraphics As Graphics = IIf(moFrameGraphics Is Nothing, GraphicsObject, moFrameGraphics)
        If oGraphics Is Nothing Then Exit Sub
        Dim oBuffer As New CBuffer
        oBuffer.nScale = mnDrawScale
        oBuffer.colCalls.Add(oCall)
        Paint(oGraphics, oBuffer)
    End Sub

    ''' <summary>A colour as the chart keeps it (ARGB, see CChart.UpdateChartSettings); an alpha of 0 or 1 (a flag bit) is opaque.</summary>
    Private Shared Function ToColor(ByVal nColor As Integer) As System.Drawing.Color
        Dim nAlpha As Integer = (nColor >> 24) And &HFF
        If nAlpha <= 1 Then nAlpha = 255
        Return System.Drawing.Color.FromArgb(nAlpha, System.Drawing.Color.FromArgb(nColor))
    End Function

    Private Function NewPen(ByVal nColor As Integer) As Pen
        Dim oPen As New Pen(ToColor(nColor), Math.Max(1, CInt(mnLineWidth)))
        Select Case mnLineStyle
            Case enuLineStyle.enuLineStyleDash : oPen.DashStyle = DashStyle.Dash
            Case enuLineStyle.enuLineStyleDot : oPen.DashStyle = DashStyle.Dot
            Case enuLineStyle.enuLineStyleDashDot : oPen.DashStyle = DashStyle.DashDot
            Case enuLineStyle.enuLineStyleDashDotDot : oPen.DashStyle = DashStyle.DashDotDot
        End Select
        Return oPen
    End Function

    ''' <summary>The font to draw with: a System.Drawing font, an OLE font (its name, size and style), else the graph font.</summary>
    Private Function ToFont(ByVal oFont As Object) As Font
        If oFont Is Nothing Then oFont = moGraphFont
        If TypeOf oFont Is Font Then Return DirectCast(oFont, Font)
        If TypeOf oFont Is stdole.Font Then
            Dim oOle As stdole.Font = DirectCast(oFont, stdole.Font)
            Dim nStyle As FontStyle = IIf(oOle.Bold, FontStyle.Bold, FontStyle.Regular) Or IIf(oOle.Italic, FontStyle.Italic, FontStyle.Regular)
            Dim sName As String = IIf(String.IsNullOrEmpty(oOle.Name), SystemFonts.DefaultFont.Name, oOle.Name)
            Return New Font(sName, CSng(IIf(oOle.Size > 0, oOle.Size, 8)), nStyle)
        End If
        Return SystemFonts.DefaultFont
    End Function

    Private Function Measure(ByVal sText As String, ByVal oFont As Object) As SizeF
        If moMeasure Is Nothing Then moMeasure = Graphics.FromImage(New Bitmap(1, 1))
        If String.IsNullOrEmpty(sText) Then Return SizeF.Empty
        Return moMeasure.MeasureString(sText, ToFont(oFont), PointF.Empty, StringFormat.GenericTypographic)
    End Function

    Private Shared Function Points(ByVal oMap As CMap, ByVal afX() As Single, ByVal afY() As Single, ByVal lNumPoints As Integer) As PointF()
        Dim aPoints(Math.Min(lNumPoints, Math.Min(afX.Length, afY.Length)) - 1) As PointF
        For i As Integer = 0 To aPoints.Length - 1
            aPoints(i) = New PointF(oMap.X(afX(i)), oMap.Y(afY(i)))
        Next
        Return aPoints
    End Function

    ''' <summary>The rectangle between two user corners, in pixels.</summary>
    Private Shared Function Box(ByVal oMap As CMap, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As RectangleF
        Dim fLeft As Single = oMap.X(fX1), fRight As Single = oMap.X(fX2), fTop As Single = oMap.Y(fY1), fBottom As Single = oMap.Y(fY2)
        Return RectangleF.FromLTRB(Math.Min(fLeft, fRight), Math.Min(fTop, fBottom), Math.Max(fLeft, fRight), Math.Max(fTop, fBottom))
    End Function

#Region "Drawing"

    ''' <summary>A line, or with nFlags' box bits (enuLineFlags.B, .BF) the rectangle it spans, outlined or filled.</summary>
    Public Sub Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line
        Dim oPen As Pen = NewPen(lColor)
        mfCurrentX = fX2 : mfCurrentY = fY2
        If (nFlags And 32) <> 0 Then
            Draw(Sub(g, m)
                     Dim r As RectangleF = Box(m, fX1, fY1, fX2, fY2)
                     g.FillRectangle(New SolidBrush(oPen.Color), r.X, r.Y, r.Width + 1, r.Height + 1)
                 End Sub)
        ElseIf (nFlags And 16) <> 0 Then
            Draw(Sub(g, m)
                     Dim r As RectangleF = Box(m, fX1, fY1, fX2, fY2)
                     g.DrawRectangle(oPen, r.X, r.Y, r.Width, r.Height)
                 End Sub)
        Else
            Draw(Sub(g, m) g.DrawLine(oPen, m.X(fX1), m.Y(fY1), m.X(fX2), m.Y(fY2)))
        End If
    End Sub

    Public Sub PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLine
        If lNumPoints < 2 Then Exit Sub
        Dim afX() As Single = CType(afArrXCoord.Clone(), Single()), afY() As Single = CType(afArrYCoord.Clone(), Single())
        Dim oPen As Pen = NewPen(lColor)
        Draw(Sub(g, m) g.DrawLines(oPen, Points(m, afX, afY, lNumPoints)))
    End Sub

    ''' <summary>Each segment takes the colour of the point it ends at.</summary>
    Public Sub PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer) Implements IOTPicture.PolyLineWithColors
        If lNumPoints < 2 Then Exit Sub
        Dim afX() As Single = CType(afArrXCoord.Clone(), Single()), afY() As Single = CType(afYCoord.Clone(), Single())
        Dim aoPens(lNumPoints - 1) As Pen
        For i As Integer = 1 To lNumPoints - 1
            aoPens(i) = NewPen(anArrColors(i))
        Next
        Draw(Sub(g, m)
                 Dim aPoints() As PointF = Points(m, afX, afY, lNumPoints)
                 For i As Integer = 1 To aPoints.Length - 1
                     g.DrawLine(aoPens(i), aPoints(i - 1), aPoints(i))
                 Next
             End Sub)
    End Sub

    ''' <summary>Text with its top left corner at (fX, fY), in a box Width x Height pixels wide when given.</summary>
    Public Sub Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, Optional ByVal Width As Single = 0, Optional ByVal Height As Single = 0, Optional ByVal Color As Object = Nothing, Optional ByVal Font As Object = Nothing, Optional ByVal Format As enuTextFormat = 0) Implements IOTPicture.Text
        If String.IsNullOrEmpty(sText) Then Exit Sub
        Dim oFont As Font = ToFont(Font)
        Dim oBrush As New SolidBrush(ToColor(IIf(Color Is Nothing, mnForeColor, Color)))
        ' A box cuts the text at its edges (no whole-line limit: a line partly in the box shows partly).
        Dim oFormat As New StringFormat(StringFormat.GenericTypographic)
        oFormat.FormatFlags = StringFormatFlags.NoWrap
        If (Format And enuTextFormat.enuTextFormatRight) <> 0 Then oFormat.Alignment = StringAlignment.Far
        If (Format And enuTextFormat.enuTextFormatHCenter) <> 0 Then oFormat.Alignment = StringAlignment.Center
        If (Format And enuTextFormat.enuTextFormatBottom) <> 0 Then oFormat.LineAlignment = StringAlignment.Far
        If (Format And enuTextFormat.enuTextFormatVCenter) <> 0 Then oFormat.LineAlignment = StringAlignment.Center
        Draw(Sub(g, m)
                 If Width > 0 And Height > 0 Then
                     g.DrawString(sText, oFont, oBrush, New RectangleF(m.X(fX), m.Y(fY), Width, Height), oFormat)
                 Else
                     g.DrawString(sText, oFont, oBrush, m.X(fX), m.Y(fY), oFormat)
                 End If
             End Sub)
    End Sub

    Public Function TextWidth(ByVal sText As String) As Single Implements IOTPicture.TextWidth
        Return Measure(sText, Nothing).Width
    End Function

    Public Function TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextWidthEx
        Return Measure(sText, oFont).Width
    End Function

    Public Function TextHeight(ByVal sText As String) As Single Implements IOTPicture.TextHeight
        Return Measure(sText, Nothing).Height
    End Function

    Public Function TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextHeightEx
        Return Measure(sText, oFont).Height
    End Function

    ''' <summary>A 7-pixel signal mark with its top left corner at (fX, fY): an up arrow for long, down for short, a cross for an exit.</summary>
    Public Sub DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements IOTPicture.DrawSignal
        Draw(Sub(g, m)
                 Dim fLeft As Single = m.X(fX), fTop As Single = m.Y(fY)
                 If (nSignal And (enuSignals.enuSignalsLong Or enuSignals.enuSignalsPendingLong Or enuSignals.enuSignalsReinforcingLong Or enuSignals.enuSignalsTradingLong)) <> 0 Then
                     g.FillPolygon(Brushes.Green, {New PointF(fLeft + 3.5F, fTop), New PointF(fLeft + 7, fTop + 7), New PointF(fLeft, fTop + 7)})
                 ElseIf (nSignal And (enuSignals.enuSignalsShort Or enuSignals.enuSignalsPendingShort Or enuSignals.enuSignalsReinforcingShort Or enuSignals.enuSignalsTradingShort)) <> 0 Then
                     g.FillPolygon(Brushes.Red, {New PointF(fLeft, fTop), New PointF(fLeft + 7, fTop), New PointF(fLeft + 3.5F, fTop + 7)})
                 ElseIf nSignal <> enuSignals.enuSignalsNone Then
                     g.DrawLine(Pens.Blue, fLeft, fTop, fLeft + 7, fTop + 7)
                     g.DrawLine(Pens.Blue, fLeft, fTop + 7, fLeft + 7, fTop)
                 End If
             End Sub)
    End Sub

    ''' <summary>An image (System.Drawing.Image) stretched over the box; TransparentColor (an OLE colour) is left out.</summary>
    Public Sub DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements IOTPicture.DrawBitmap
        Dim oImage As Image = TryCast(oPicture, Image)
        If oImage Is Nothing Then Exit Sub
        Dim oAttributes As New Imaging.ImageAttributes
        If Not TransparentColor Is Nothing Then oAttributes.SetColorKey(ToColor(CInt(TransparentColor)), ToColor(CInt(TransparentColor)))
        Draw(Sub(g, m)
                 Dim fLeft As Single = m.X(fX), fTop As Single = m.Y(fY)
                 g.DrawImage(oImage, New Rectangle(CInt(fLeft), CInt(fTop), CInt(Width), CInt(Height)), 0, 0, oImage.Width, oImage.Height, GraphicsUnit.Pixel, oAttributes)
             End Sub)
    End Sub

    Public Sub Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Triangle
        Polygon(New Single() {fX1, fX2, fX3}, New Single() {fY1, fY2, fY3}, 3, lLineColor, lFillColor)
    End Sub

    ''' <summary>A closed polygon outlined in lLineColor and filled with lFillColor (-1: not filled).</summary>
    Public Sub Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Polygon
        If lNumPoints < 2 Then Exit Sub
        Dim afX() As Single = CType(afArrXCoord.Clone(), Single()), afY() As Single = CType(afYCoord.Clone(), Single())
        Dim oPen As Pen = NewPen(lLineColor)
        Draw(Sub(g, m)
                 Dim aPoints() As PointF = Points(m, afX, afY, lNumPoints)
                 If lFillColor <> -1 Then g.FillPolygon(New SolidBrush(ToColor(lFillColor)), aPoints)
                 g.DrawPolygon(oPen, aPoints)
             End Sub)
    End Sub

    ''' <summary>The ellipse in the box; nCount is how many segments of one pixel approximate its outline.</summary>
    Public Sub Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Ellipse
        Dim oPen As Pen = NewPen(lLineColor)
        Dim fA As Single = Math.Abs(fRight - fLeft) / 2 / IIf(fXOnePixelInUserScale = 0, 1, Math.Abs(fXOnePixelInUserScale))
        Dim fB As Single = Math.Abs(fBottom - fTop) / 2 / IIf(fYOnePixelInUserScale = 0, 1, Math.Abs(fYOnePixelInUserScale))
        nCount = Math.Max(8, CInt(Math.PI * (fA + fB)))
        Draw(Sub(g, m)
                 Dim r As RectangleF = Box(m, fLeft, fTop, fRight, fBottom)
                 If lFillColor <> -1 Then g.FillEllipse(New SolidBrush(ToColor(lFillColor)), r)
                 g.DrawEllipse(oPen, r)
             End Sub)
    End Sub

    Public Sub VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.VerticalMarker
        Line(nFlags, fX1, fY1, fX1, fY2, lColor)
    End Sub

    ''' <summary>Text at (fX, fY), cut off at the rectangle fLeft..fRight, fTop..fBottom.</summary>
    Public Sub ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements IOTPicture.ClipText
        If String.IsNullOrEmpty(sText) Then Exit Sub
        Dim oDrawFont As Font = ToFont(oFont)
        Dim oBrush As New SolidBrush(ToColor(lColor))
        Draw(Sub(g, m)
                 Dim oState As GraphicsState = g.Save()
                 g.IntersectClip(Box(m, fLeft, fTop, fRight, fBottom))
                 g.DrawString(sText, oDrawFont, oBrush, m.X(fX), m.Y(fY), StringFormat.GenericTypographic)
                 g.Restore(oState)
             End Sub)
    End Sub

    ''' <summary>
    ''' True when a box of fDevWidth x fDevHeight pixels at the user point (offset by the pixel
    ''' offsets) lies wholly inside the zone's scale area, so it can be drawn unclipped.
    ''' </summary>
    Public Function Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip
        Dim oMap As CMap = MapOf(GetScale(nChartZone))
        Dim oArea As RectangleF? = oMap.ClipRect()
        If Not oArea.HasValue Then Return True
        Dim oBox As New RectangleF(oMap.X(fUserX) + fHPixelOffset, oMap.Y(fUserY) + fVPixelOffset, fDevWidth, fDevHeight)
        Return oArea.Value.Contains(oBox)
    End Function

    Public Function LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements IOTPicture.LoadTexture
        Dim oImage As New Bitmap(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
        If lTransparentColor <> -1 Then oImage.MakeTransparent(ToColor(lTransparentColor))
        mcolTextures.Add(oImage)
        Return mcolTextures.Count
    End Function

    ''' <summary>The part (fTU1, fTV1)-(fTU2, fTV2) of a texture (0..1 of its size) over the box, tinted by nothing.</summary>
    Public Sub Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTPicture.Texture
        If lTextureId < 1 Or lTextureId > mcolTextures.Count Then Exit Sub
        Dim oImage As Image = mcolTextures(lTextureId - 1)
        Draw(Sub(g, m)
                 Dim oSource As New RectangleF(fTU1 * oImage.Width, fTV1 * oImage.Height, (fTU2 - fTU1) * oImage.Width, (fTV2 - fTV1) * oImage.Height)
                 g.DrawImage(oImage, New RectangleF(m.X(fX) + fOffsetX, m.Y(fY) + fOffsetY, fWidth, fHeight), oSource, GraphicsUnit.Pixel)
             End Sub)
    End Sub

#End Region

#Region "Scales"

    Private Function NewHandle() As Integer
        mnNextHandle += 1
        Return mnNextHandle
    End Function

    ''' <summary>A scale mapping the user rectangle onto the device one (user Y upward from the device rectangle's bottom).</summary>
    Public Function CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
        Dim tScale As TypeUserScale
        tScale.tDevScale = New tScale With {.fOriginX = fDevX, .fOriginY = fDevY, .fWidth = fDevWidth, .fHeight = fDevHeight}
        tScale.tUserScale = New tScale With {.fOriginX = fUserX, .fOriginY = fUserY, .fWidth = fUserWidth, .fHeight = fUserHeight}
        tScale.bLogScale = bLog
        tScale.bUsed = True
        tScale.nChartZone = enuPCDChartZone.enuChartZoneNone
        Dim nHandle As Integer = NewHandle()
        mcolScales(nHandle) = tScale
        Return nHandle
    End Function

    Public Function CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
        Return CreateUserDevScaleEx(False, fDevX, fDevY, fDevWidth, fDevHeight, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    ''' <summary>A scale of the user rectangle over the whole picture, the one GetScale then gives for nGraphZone.</summary>
    Public Function CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements IOTPicture.CreateScale
        Dim nHandle As Integer = CreateUserDevScale(0, 0, IIf(moFrame Is Nothing, 1, moFrame.Width), IIf(moFrame Is Nothing, 1, moFrame.Height), fOriX, fOriY, fExtX, fExtY)
        Dim tScale As TypeUserScale = mcolScales(nHandle)
        tScale.nChartZone = nGraphZone
        mcolScales(nHandle) = tScale
        mcolZoneScales(nGraphZone) = nHandle
        Return nHandle
    End Function

    ''' <summary>Pixels on a 3D picture are its user units: the identity scale.</summary>
    Public Function Create3DIdentityScale() As Integer Implements IOTPicture.Create3DIdentityScale
        Return 0
    End Function

    Public Function SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
        If Not mcolScales.ContainsKey(nFromScale) Then Return False
        mcolZoneScales(nGraphZone) = nFromScale
        Return True
    End Function

    Public Sub DestroyScale(ByVal nScale As Integer) Implements IOTPicture.DestroyScale
        mcolScales.Remove(nScale)
        For Each nZone As enuPCDChartZone In mcolZoneScales.Where(Function(p) p.Value = nScale).Select(Function(p) p.Key).ToArray()
            mcolZoneScales.Remove(nZone)
        Next
    End Sub

    Public Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements IOTPicture.GetScaleInfo
        Dim tScale As TypeUserScale = UserScales(nScale)
        Dim tRect As tScale = IIf(bUserScale, tScale.tUserScale, tScale.tDevScale)
        fOriginX = tRect.fOriginX : fOriginY = tRect.fOriginY : fWidth = tRect.fWidth : fHeight = tRect.fHeight
    End Sub

    ''' <summary>The scale made for the zone (0, the pixels, when none was).</summary>
    Public Function GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements IOTPicture.GetScale
        Dim nScale As Integer
        mcolZoneScales.TryGetValue(nGraphZone, nScale)
        Return nScale
    End Function

    ''' <summary>The scale's rectangles (for scale 0 both are the whole picture).</summary>
    Public ReadOnly Property UserScales(ByVal nScale As Integer) As TypeUserScale Implements IOTPicture.UserScales
        Get
            Dim tScale As TypeUserScale
            If mcolScales.TryGetValue(nScale, tScale) Then Return tScale
            Dim tAll As New tScale With {.fWidth = IIf(moFrame Is Nothing, 0, moFrame.Width), .fHeight = IIf(moFrame Is Nothing, 0, moFrame.Height)}
            tScale.tDevScale = tAll : tScale.tUserScale = tAll
            Return tScale
        End Get
    End Property

    Public Function XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XDevToUser
        Return MapOf(nScale).UserX(fDevX)
    End Function

    Public Function YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YDevToUser
        Return MapOf(nScale).UserY(fDevY)
    End Function

    Public Function XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XUserToDev
        Return MapOf(nScale).X(fUserX)
    End Function

    Public Function YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YUserToDev
        Return MapOf(nScale).Y(fUserY)
    End Function

    Public Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointDevToUser
        Dim oMap As CMap = MapOf(nScale)
        fUserX = oMap.UserX(fDevX) : fUserY = oMap.UserY(fDevY)
        Return True
    End Function

    Public Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointUserToDev
        Dim oMap As CMap = MapOf(nScale)
        fDevX = oMap.X(fUserX) : fDevY = oMap.Y(fUserY)
        Return True
    End Function

    ''' <summary>Whether the user point falls in the scale's device rectangle.</summary>
    Public Function PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointVisible
        Return WithinArea(nScale, XUserToDev(fX, nScale), YUserToDev(fY, nScale), True)
    End Function

    ''' <summary>Whether the pixel (fX, fY) falls in the scale's device rectangle (its edges count with bIncludeBorder).</summary>
    Public Function WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
        With UserScales(nScale).tDevScale
            Dim fLeft As Single = Math.Min(.fOriginX, .fOriginX + .fWidth), fRight As Single = Math.Max(.fOriginX, .fOriginX + .fWidth)
            Dim fTop As Single = Math.Min(.fOriginY, .fOriginY + .fHeight), fBottom As Single = Math.Max(.fOriginY, .fOriginY + .fHeight)
            If bIncludeBorder Then Return fX >= fLeft And fX <= fRight And fY >= fTop And fY <= fBottom
            Return fX > fLeft And fX < fRight And fY > fTop And fY < fBottom
        End With
    End Function

    ''' <summary>Picture pixels and screen pixels are one (the picture is drawn unscaled).</summary>
    Public Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements IOTPicture.ScaleScreenCoordinates
        fXAdjusted = fX : fYAdjusted = fY
    End Sub

    Public ReadOnly Property OnePixelSizeX() As Single Implements IOTPicture.OnePixelSizeX
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property OnePixelSizeY() As Single Implements IOTPicture.OnePixelSizeY
        Get
            Return 1
        End Get
    End Property

    ''' <summary>The scale direct drawing (outside buffers) goes through; 0 is the pixels.</summary>
    Public Property DrawScale() As Integer Implements IOTPicture.DrawScale
        Get
            Return mnDrawScale
        End Get
        Set(ByVal value As Integer)
            mnDrawScale = value
        End Set
    End Property

#End Region

#Region "Buffers"

    Public Function CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
        Dim nHandle As Integer = NewHandle()
        mcolBuffers(nHandle) = New CBuffer With {.nZOrder = lZOrder, .sDescription = sDescription}
        Return nHandle
    End Function

    Public Sub DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer
        Dim oBuffer As CBuffer = Nothing
        If mcolBuffers.TryGetValue(lHandle, oBuffer) AndAlso oBuffer Is moCurrent Then moCurrent = Nothing
        mcolBuffers.Remove(lHandle)
    End Sub

    ''' <summary>With bEnable, what is drawn next goes into the buffer, and the buffer is drawn through scale lScale; without, drawing goes straight to the picture again.</summary>
    Public Sub EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, Optional ByVal lScale As Integer = 0) Implements IOTPicture.EnableBuffer
        Dim oBuffer As CBuffer = Nothing
        If Not mcolBuffers.TryGetValue(lHandle, oBuffer) Then Exit Sub
        If bEnable Then
            oBuffer.nScale = lScale
            moCurrent = oBuffer
        ElseIf moCurrent Is oBuffer Then
            moCurrent = Nothing
        End If
    End Sub

    Public Sub ClearBuffer(ByVal lHandle As Integer) Implements IOTPicture.ClearBuffer
        Dim oBuffer As CBuffer = Nothing
        If mcolBuffers.TryGetValue(lHandle, oBuffer) Then oBuffer.colCalls.Clear()
    End Sub

    ''' <summary>Shows the buffer in the frame being rendered (outside a render: the picture is asked for a new paint).</summary>
    Public Sub DrawBuffer(ByVal lHandle As Integer) Implements IOTPicture.DrawBuffer
        Dim oBuffer As CBuffer = Nothing
        If Not mcolBuffers.TryGetValue(lHandle, oBuffer) Then Exit Sub
        If mcolShown Is Nothing Then
            Invalidate()
        ElseIf Not mcolShown.Contains(oBuffer) Then
            mcolShown.Add(oBuffer)
        End If
    End Sub

    ''' <summary>
    ''' Shows part of a buffer. The ranges count the vertices and lines of a 3D picture's lists,
    ''' which this picture does not keep; it shows the whole buffer, clipped to the area of the
    ''' buffer's scale, which leaves out the same records.
    ''' </summary>
    Public Sub DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer) Implements IOTPicture.DrawBufferEx
        DrawBuffer(lHandle)
    End Sub

    Public Property BufferDrawing() As Boolean Implements IOTPicture.BufferDrawing
        Get
            Return mbBufferDrawing
        End Get
        Set(ByVal value As Boolean)
            mbBufferDrawing = value
        End Set
    End Property

#End Region

#Region "Graphs, zones and the surface"

    ''' <summary>Draws the picture again now (onto GraphicsObject during a paint); asked while a render runs, that render serves.</summary>
    Public Sub Refresh() Implements IOTPicture.Refresh
        If mcolShown Is Nothing Then Render()
    End Sub

    Public Sub GraphChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphChange
        Invalidate()
    End Sub

    Public Sub GraphSelChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphSelChange
        moSelectedGraph = oGraph
        Invalidate()
    End Sub

    ''' <summary>The graph stops: it leaves the picture.</summary>
    Public Sub CancelGraph(ByVal oGraph As IOTGraph) Implements IOTPicture.CancelGraph
        DeleteGraph(oGraph)
        Invalidate()
    End Sub

    Public Function GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.GetDefaultSettings
        Return mcolDefaults.TryGetValue(nGraphType, oSettings)
    End Function

    Public Function SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.SetDefaultSettings
        mcolDefaults(nGraphType) = oSettings
        Return True
    End Function

    ''' <summary>The pane (Plot1..Plot16) holding the caption, or the first free one; it is kept until released.</summary>
    Public Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements IOTPicture.GetPlotArea
        For Each oEntry As KeyValuePair(Of enuPCDChartZone, String) In mcolCaptions
            If String.Compare(oEntry.Value, sCaption, True) = 0 Then Return oEntry.Key
        Next
        For nZone As enuPCDChartZone = enuPCDChartZone.enuChartZonePlot1 To enuPCDChartZone.enuChartZonePlot16
            If Not mcolCaptions.ContainsKey(nZone) Then mcolCaptions(nZone) = sCaption : Return nZone
        Next
        Return enuPCDChartZone.enuChartZoneNone
    End Function

    Public Sub ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements IOTPicture.ReleasePlotArea
        mcolCaptions.Remove(nPlotArea)
    End Sub

    Default Public Property PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements IOTPicture.PlotCaption
        Get
            Dim sCaption As String = String.Empty
            mcolCaptions.TryGetValue(nPlotArea, sCaption)
            Return sCaption
        End Get
        Set(ByVal value As String)
            mcolCaptions(nPlotArea) = value
        End Set
    End Property

    Public Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements IOTPicture.SetCrossHairs
        CrossHairs(bVisible, lX)
    End Sub

    Public Sub AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements IOTPicture.AsyncSetFocus
        If Not moControl Is Nothing Then moControl.Focus()
    End Sub

    ''' <summary>A picture of its own has no chart to recalculate: it is painted again.</summary>
    Public Sub RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As IOTSystemPlotEx) Implements IOTPicture.RecalcChart
        Invalidate()
    End Sub

    ''' <summary>False: the picture is drawn in this process (not by the 3D server of the API).</summary>
    Public ReadOnly Property API() As Boolean Implements IOTPicture.API
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property hWnd() As Integer Implements IOTPicture.hWnd
        Get
            If moControl Is Nothing Then Return 0
            Return moControl.Handle.ToInt32()
        End Get
    End Property

    ''' <summary>No device context is held between paints (GDI+ draws through Graphics objects).</summary>
    Public Property hDC() As Integer Implements IOTPicture.hDC
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Function GetGraphFont() As Object Implements IOTPicture.GetGraphFont
        Return moGraphFont
    End Function

    Public Sub SetGraphFont(ByVal oFont As Object) Implements IOTPicture.SetGraphFont
        moGraphFont = oFont
    End Sub

    ''' <summary>A palette entry set on the picture; unset entries are the foreground colour.</summary>
    Public Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Palette
        Get
            Dim nColor As Integer = mnForeColor
            mcolPalette.TryGetValue(nPaletteIndex, nColor)
            Return nColor
        End Get
        Set(ByVal value As Integer)
            mcolPalette(nPaletteIndex) = value
        End Set
    End Property

    Public Property Color(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Color
        Get
            Return Palette(nPaletteIndex)
        End Get
        Set(ByVal value As Integer)
            Palette(nPaletteIndex) = value
        End Set
    End Property

    ''' <summary>The picture itself has no bars; the chart drawn on it knows its TBO range.</summary>
    Public ReadOnly Property LeftTBO() As Integer Implements IOTPicture.LeftTBO
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property RightTBO() As Integer Implements IOTPicture.RightTBO
        Get
            Return 0
        End Get
    End Property

    Public Property PriceScalePosition() As enuPriceScalePosition Implements IOTPicture.PriceScalePosition
        Get
            Return mnPriceScalePosition
        End Get
        Set(ByVal value As enuPriceScalePosition)
            mnPriceScalePosition = value
        End Set
    End Property

    Public Property CurrentX() As Single Implements IOTPicture.CurrentX
        Get
            Return mfCurrentX
        End Get
        Set(ByVal value As Single)
            mfCurrentX = value
        End Set
    End Property

    Public Property CurrentY() As Single Implements IOTPicture.CurrentY
        Get
            Return mfCurrentY
        End Get
        Set(ByVal value As Single)
            mfCurrentY = value
        End Set
    End Property

    Public Property DrawMode() As enuPCDDrawMode Implements IOTPicture.DrawMode
        Get
            Return mnDrawMode
        End Get
        Set(ByVal value As enuPCDDrawMode)
            mnDrawMode = value
        End Set
    End Property

    Public Property LineStyle() As enuLineStyle Implements IOTPicture.LineStyle
        Get
            Return mnLineStyle
        End Get
        Set(ByVal value As enuLineStyle)
            mnLineStyle = value
        End Set
    End Property

    Public Property LineWidth() As Short Implements IOTPicture.LineWidth
        Get
            Return mnLineWidth
        End Get
        Set(ByVal value As Short)
            mnLineWidth = value
        End Set
    End Property

    Public Property TextAlign() As Integer Implements IOTPicture.TextAlign
        Get
            Return mnTextAlign
        End Get
        Set(ByVal value As Integer)
            mnTextAlign = value
        End Set
    End Property

    Public Property FillColor() As Integer Implements IOTPicture.FillColor
        Get
            Return mnFillColor
        End Get
        Set(ByVal value As Integer)
            mnFillColor = value
        End Set
    End Property

    Public Property FillStyle() As enuFillStyle Implements IOTPicture.FillStyle
        Get
            Return mnFillStyle
        End Get
        Set(ByVal value As enuFillStyle)
            mnFillStyle = value
        End Set
    End Property

    Public Property BackColor() As Integer Implements IOTPicture.BackColor
        Get
            Return mnBackColor
        End Get
        Set(ByVal value As Integer)
            mnBackColor = value
        End Set
    End Property

    Public Property ForeColor() As Integer Implements IOTPicture.ForeColor
        Get
            Return mnForeColor
        End Get
        Set(ByVal value As Integer)
            mnForeColor = value
        End Set
    End Property

    Public Property MousePointer() As Integer Implements IOTPicture.MousePointer
        Get
            Return mnMousePointer
        End Get
        Set(ByVal value As Integer)
            mnMousePointer = value
        End Set
    End Property

    Public Property PriceMagnet() As Boolean Implements IOTPicture.PriceMagnet
        Get
            Return mbPriceMagnet
        End Get
        Set(ByVal value As Boolean)
            mbPriceMagnet = value
        End Set
    End Property

    Public Property UseClip() As Boolean Implements IOTPicture.UseClip
        Get
            Return mbUseClip
        End Get
        Set(ByVal value As Boolean)
            mbUseClip = value
        End Set
    End Property

#End Region


End Class
