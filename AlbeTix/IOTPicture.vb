' Declares the COM-visible drawing contract for a chart picture control, with the Imports
' supplying the Guid attribute. Lines, polylines, polygons, ellipses, text, bitmaps and textures
' are drawn in coordinates tied to Integer scale values, which map a device (pixel) space to a
' user space. A scale can be made for a chart zone or from explicit device and user rectangles,
' then passed to the conversion, visibility and clipping calls, and DestroyScale takes one back.
' CreateBuffer likewise returns an Integer, and the enable, clear, draw and destroy buffer calls
' each take an Integer handle. Pen, fill, color, font and current-position settings are exposed as
' properties rather than as parameters of most drawing calls.
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed Guid gives this interface a stable COM identity. Unmanaged clients bind to it and to
''' the declared member order, so changing either breaks them.
''' </summary>
<Guid("ACF69E79-6672-45AB-989C-1EED433789A0")> Public Interface IOTPicture
   'Methods and properties for the OTPicture control. These methods and properties can be called from Unmanaged code as well.
   '.Net managed code should not call these methods, since .Net can access the underlying COM object directly.
   Sub Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer)
   ''' <summary>
   ''' Coordinates come as two parallel ByRef arrays, X and Y, and the number of points is passed
   ''' separately in lNumPoints.
   ''' </summary>
   Sub PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer)
   ''' <summary>
   ''' Color and Font are typed Object, so a caller can leave them as Nothing or pass a COM variant.
   ''' When omitted, Width and Height are 0 and Format is the zero member of enuTextFormat.
   ''' </summary>
   Sub Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, Optional ByVal Width As Single = 0, Optional ByVal Height As Single = 0, Optional ByVal Color As Object = Nothing, Optional ByVal Font As Object = Nothing, Optional ByVal Format As enuTextFormat = 0)

   Function TextWidth(ByVal sText As String) As Single
   ''' <summary>
   ''' The Ex measuring variants take the font to measure with in oFont. The plain forms take no
   ''' font argument.
   ''' </summary>
   Function TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single
   Function TextHeight(ByVal sText As String) As Single
   Function TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single
   Sub DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single)
   ''' <summary>
   ''' oPicture and TransparentColor are late-bound Object parameters, so this signature does not
   ''' fix which types they accept.
   ''' </summary>
   Sub DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object)
   ''' <summary>
   ''' Each of the four single-axis converters takes an nScale, which selects the scale that does
   ''' the mapping between device and user units.
   ''' </summary>
   Function XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single
   Function YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single
   Function XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single
   Function YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single
   ''' <summary>
   ''' Both point converters hand the converted pair back through ByRef outputs and also return a
   ''' Boolean. bPriceMagnet is given per call here, separately from the PriceMagnet property.
   ''' </summary>
   Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean
   Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean
   Function PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean
   Sub Refresh()

   ''' <summary>
   ''' A scale for a chart zone is built from an origin (fOriX, fOriY) and an extent (fExtX, fExtY),
   ''' and its Integer value is returned.
   ''' </summary>
   Function CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer
   Function SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean
   Sub DestroyScale(ByVal nScale As Integer)
   ''' <summary>
   ''' bUserScale chooses which of the scale's rectangles is reported through the four ByRef
   ''' outputs.
   ''' </summary>
   Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single)
   Function GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer

   'Plot Properties
   Sub GraphChange(ByRef oGraph As IOTGraph)
   ''' <summary>
   ''' Both graph-change calls take oGraph ByRef, so the callee may replace the caller's reference.
   ''' CancelGraph takes it ByVal and cannot.
   ''' </summary>
   Sub GraphSelChange(ByRef oGraph As IOTGraph)
   Sub CancelGraph(ByVal oGraph As IOTGraph)
   ''' <summary>
   ''' oSettings is ByRef in both the Get and Set calls, which lets the callee assign a new object
   ''' into the caller's variable.
   ''' </summary>
   Function GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean
   Function SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean
   'Shape plot related
   Sub Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer)
   Sub Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer)
   ''' <summary>
   ''' fXOnePixelInUserScale and fYOnePixelInUserScale give the size of one pixel in user units per
   ''' axis. nCount is ByRef, so the call can write a value back.
   ''' </summary>
   Sub Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer)

   'Candlestick plot related
   Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone 'Accepts the Caption, (Count how many times this caption is already repeated) & Returns the next plotArea with this Caption
   ''' <summary>
   ''' Takes a zone previously handed out by GetPlotArea.
   ''' </summary>
   Sub ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone)
   'Used in volume access for candlestick charts
   Sub PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer)
   ''' <summary>
   ''' Has the same flags, endpoints and color parameters as Line.
   ''' </summary>
   Sub VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer)
   ''' <summary>
   ''' The clip box is given as left, right, top, bottom. This differs from Ellipse, which takes
   ''' left, top, right, bottom, so arguments must not be copied positionally between the two.
   ''' </summary>
   Sub ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object)
   ''' <summary>
   ''' Units are mixed here: the position is in user coordinates, while the width, height and both
   ''' pixel offsets are in device units.
   ''' </summary>
   Function Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean

   Property PriceScalePosition() As enuPriceScalePosition
   ''' <summary>
   ''' As the Default member, picture(zone) reads or writes the caption of that plot area.
   ''' </summary>
   Default Property PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String
   Property CurrentX() As Single
   Property CurrentY() As Single
   Property DrawMode() As enuPCDDrawMode
   Property LineStyle() As enuLineStyle
   Property LineWidth() As Short
   Property TextAlign() As Integer
   Property FillColor() As Integer
   Property FillStyle() As enuFillStyle
   Property BackColor() As Integer
   Property ForeColor() As Integer
   ''' <summary>
   ''' hDC can be set, while hWnd is read-only. Both are 32-bit Integer values.
   ''' </summary>
   Property hDC() As Integer
   ReadOnly Property hWnd() As Integer
   Property DrawScale() As Integer
   ''' <summary>
   ''' The graph font is reached through a Get/Set method pair rather than a property, and it is
   ''' typed Object.
   ''' </summary>
   Function GetGraphFont() As Object
   Sub SetGraphFont(ByVal oFont As Object)
   Property MousePointer() As Integer
   ''' <summary>
   ''' Palette is indexed by an enuPCDPalette entry and returns the color as an Integer.
   ''' </summary>
   Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer
   Property PriceMagnet() As Boolean
   Property UseClip() As Boolean 'Is set per call, and NOT reset after every line draw. (for performance)
   ReadOnly Property LeftTBO() As Integer
   ReadOnly Property RightTBO() As Integer

   ''' <summary>
   ''' LoadTexture returns an Integer, and Texture takes an Integer lTextureId.
   ''' </summary>
   Function LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer
   ''' <summary>
   ''' The single values form, in order: two texture-space corners (TU, TV), an offset pair, and a
   ''' destination rectangle of position plus size.
   ''' </summary>
   Sub Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

   'Async only command
   Function CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer
   Sub DestroyBuffer(ByVal lHandle As Integer)
   Sub EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, Optional ByVal lScale As Integer = 0)
   Sub ClearBuffer(ByVal lHandle As Integer)
   Sub DrawBuffer(ByVal lHandle As Integer)
   ''' <summary>
   ''' Unlike DrawBuffer, this variant takes a start and a count for vertices and, separately, a
   ''' start and a count for lines.
   ''' </summary>
   Sub DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer)
   ''' <summary>
   ''' Maps a device rectangle straight onto a user rectangle without going through a chart zone.
   ''' </summary>
   Function CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer
   ''' <summary>
   ''' Takes the same eight values as CreateUserDevScale, preceded by a bLog flag.
   ''' </summary>
   Function CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer
   Function Create3DIdentityScale() As Integer
   ''' <summary>
   ''' bIncludeBorder decides whether a point lying on the area's edge counts as inside.
   ''' </summary>
   Function WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean
   ''' <summary>
   ''' Returns the scale description as a TypeUserScale for the given nScale.
   ''' </summary>
   ReadOnly Property UserScales(ByVal nScale As Integer) As TypeUserScale

   Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single)
   Sub AsyncSetFocus(ByVal lWndLostFocus As Integer) 'required for async draw otpicture to relinquish focus
   Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer)
   Property BufferDrawing() As Boolean 'if true, lines are buffered before the repaint event; use for performance in IOTChartPlot
   'Make sure to SET BufferDrawing back to false in shutdown process or the application will hangup!
   Sub RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As IOTSystemPlotEx)
   ReadOnly Property API() As Boolean 'OTAPI_ACTIVE
   ''' <summary>
   ''' Gives the size of one pixel in user units on each axis, as read-only Single values.
   ''' </summary>
   ReadOnly Property OnePixelSizeX() As Single
   ReadOnly Property OnePixelSizeY() As Single
    ' Members the implementers in the tree hold (aligned with them).
    Property Color(ByVal nPaletteIndex As enuPCDPalette) As Integer
End Interface
