Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' A line drawn on the chart between two points (user coordinates: X = TBO, Y = price): a
''' trendline, a ray (drawn on to the right edge), an extended line (both edges) or a horizontal
''' line. It is drawn with the mouse (press at the first point, release at the second), moved by
''' dragging the line and reshaped by dragging an end. CDrawEights, CDrawRewardRisk, CDrawFulcrum
''' and CDrawAlert are drawn the same way and draw their own figure from the two points.
''' Without a picture (before Initialize) user and device coordinates are the same.
''' </summary>
<ComClass(modGUIDs.CDrawTrendlineClassId, modGUIDs.CDrawTrendlineInterfaceId)> _
Public Class CDrawTrendline
    Inherits CGraphBase

    ''' <summary>How close (in pixels) a click must be to the line or an end to hit it.</summary>
    Protected Const HIT_PIXELS As Single = 4

    Private Const SETTINGS_VERSION As Integer = 1

    Protected moPicture As IOTPicture
    Protected moGraphManager As IOTGraphManager
    Protected moDP As IOTDP
    Protected mnScale As Integer
    Protected mbSelected As Boolean
    Protected mnType As enuGraphType
    Protected mafX(1) As Single
    Protected mafY(1) As Single
    Protected mnColor As Integer = &HFF0000FF
    Protected mnLineStyle As enuLineStyle
    Protected mnLineWidth As Short = 1

    ''' <summary>0 empty, 1 being drawn, 2 complete.</summary>
    Protected mnState As Integer
    ''' <summary>-1 nothing dragged, 0/1 an end, 2 the whole line.</summary>
    Protected mnDrag As Integer = -1
    Private mfDragX, mfDragY As Single

    Public Sub New()
        MyBase.New()
        mnType = enuGraphType.enuTrendline
    End Sub

    Protected Sub New(ByVal nType As enuGraphType)
        MyBase.New()
        mnType = nType
    End Sub

#Region " Coordinates "

    Protected Function ToDevX(ByVal fUserX As Single) As Single
        If moPicture Is Nothing Then Return fUserX
        Return moPicture.XUserToDev(fUserX, mnScale)
    End Function

    Protected Function ToDevY(ByVal fUserY As Single) As Single
        If moPicture Is Nothing Then Return fUserY
        Return moPicture.YUserToDev(fUserY, mnScale)
    End Function

    Protected Function ToUserX(ByVal fDevX As Single) As Single
        If moPicture Is Nothing Then Return fDevX
        Return moPicture.XDevToUser(fDevX, mnScale)
    End Function

    Protected Function ToUserY(ByVal fDevY As Single) As Single
        If moPicture Is Nothing Then Return fDevY
        Return moPicture.YDevToUser(fDevY, mnScale)
    End Function

    ''' <summary>The device size of one pixel (1 without a picture).</summary>
    Protected Function PixelX() As Single
        If moPicture Is Nothing OrElse moPicture.OnePixelSizeX = 0 Then Return 1
        Return Math.Abs(moPicture.OnePixelSizeX)
    End Function

    Protected Function PixelY() As Single
        If moPicture Is Nothing OrElse moPicture.OnePixelSizeY = 0 Then Return 1
        Return Math.Abs(moPicture.OnePixelSizeY)
    End Function

    ''' <summary>Distance of point P from the segment A-B, all in device coordinates, in pixels.</summary>
    Protected Function DistanceToSegment(ByVal fPX As Single, ByVal fPY As Single, ByVal fAX As Single, ByVal fAY As Single, ByVal fBX As Single, ByVal fBY As Single) As Single
        Dim dPX As Double = fPX / PixelX(), dPY As Double = fPY / PixelY()
        Dim dAX As Double = fAX / PixelX(), dAY As Double = fAY / PixelY()
        Dim dBX As Double = fBX / PixelX(), dBY As Double = fBY / PixelY()
        Dim dDX As Double = dBX - dAX, dDY As Double = dBY - dAY
        Dim dLen As Double = dDX * dDX + dDY * dDY
        Dim dT As Double = 0
        If dLen > 0 Then dT = Math.Max(0, Math.Min(1, ((dPX - dAX) * dDX + (dPY - dAY) * dDY) / dLen))
        Return CSng(Math.Sqrt((dPX - dAX - dT * dDX) ^ 2 + (dPY - dAY - dT * dDY) ^ 2))
    End Function

    ''' <summary>
    ''' The drawn segment in device coordinates: the two points, carried on to the area's edges for
    ''' a ray (right) and an extended line (both), level for a horizontal line.
    ''' </summary>
    Protected Sub GetDevSegment(ByVal fOri_X As Single, ByVal fWidth As Single, ByRef fX1 As Single, ByRef fY1 As Single, ByRef fX2 As Single, ByRef fY2 As Single)
        fX1 = ToDevX(mafX(0)) : fY1 = ToDevY(mafY(0))
        fX2 = ToDevX(mafX(1)) : fY2 = ToDevY(mafY(1))
        Select Case mnType
            Case enuGraphType.enuHorizontalLine
                fX1 = fOri_X : fX2 = fOri_X + fWidth : fY2 = fY1
            Case enuGraphType.enuRay, enuGraphType.enuExtendedLine
                If fX2 <> fX1 Then
                    Dim fSlope As Single = (fY2 - fY1) / (fX2 - fX1)
                    Dim fRight As Single = CSng(IIf(fX2 >= fX1, fOri_X + fWidth, fOri_X))
                    If mnType = enuGraphType.enuExtendedLine Then
                        Dim fLeft As Single = CSng(IIf(fX2 >= fX1, fOri_X, fOri_X + fWidth))
                        fY1 = fY1 + (fLeft - fX1) * fSlope : fX1 = fLeft
                    End If
                    fY2 = fY1 + (fRight - fX1) * fSlope : fX2 = fRight
                End If
        End Select
    End Sub

    ''' <summary>
    ''' What a click at device point (fX, fY) hits: 0 or 1 an end, 2 the line, -1 nothing.
    ''' </summary>
    Protected Overridable Function HitTest(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fWidth As Single) As Integer
        Dim fX1, fY1, fX2, fY2 As Single
        If mnState < 2 Then Return -1
        For i As Integer = 0 To 1
            If DistanceToSegment(fX, fY, ToDevX(mafX(i)), ToDevY(mafY(i)), ToDevX(mafX(i)), ToDevY(mafY(i))) <= HIT_PIXELS Then Return i
        Next
        GetDevSegment(fOri_X, fWidth, fX1, fY1, fX2, fY2)
        If DistanceToSegment(fX, fY, fX1, fY1, fX2, fY2) <= HIT_PIXELS Then Return 2
        Return -1
    End Function

#End Region

#Region " CGraphBase "

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moPicture = oPicture
        moGraphManager = oGraphManager
        moDP = oDP
        If mnScale = 0 AndAlso Not moPicture Is Nothing Then mnScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)
    End Sub

    Public Overrides Sub Terminate()
        moPicture = Nothing
        moGraphManager = Nothing
        moDP = Nothing
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim fX1, fY1, fX2, fY2 As Single
        If mnState = 0 OrElse moPicture Is Nothing Then Exit Sub
        moPicture.LineStyle = mnLineStyle
        moPicture.LineWidth = CShort(IIf(mbSelected, mnLineWidth + 1, mnLineWidth))
        GetDevSegment(fOri_X, fWidth, fX1, fY1, fX2, fY2)
        DrawFigure(fOri_X, fOri_Y, fWidth, fHeight, fX1, fY1, fX2, fY2)
    End Sub

    ''' <summary>Draws the figure from the segment (device coordinates); a line here.</summary>
    Protected Overridable Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        moPicture.Line(0, fX1, fY1, fX2, fY2, mnColor)
    End Sub

    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If (nButton And enuMouseButtons.enuLeftButton) = 0 Then Return False
        If mnState = 0 Then
            mafX(0) = ToUserX(fX) : mafY(0) = ToUserY(fY)
            mafX(1) = mafX(0) : mafY(1) = mafY(0)
            mnState = 1
            mbSelected = True
            Return True
        End If
        If mnState = 1 Then Return True

        mnDrag = HitTest(fX, fY, fOri_X, fWidth)
        mbSelected = mnDrag >= 0
        mfDragX = ToUserX(fX) : mfDragY = ToUserY(fY)
        If mbSelected AndAlso Not moPicture Is Nothing Then moPicture.GraphSelChange(Me)
        Return mbSelected
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim fUserX As Single = ToUserX(fX), fUserY As Single = ToUserY(fY)
        If mnState = 1 Then
            mafX(1) = fUserX : mafY(1) = fUserY
            Return True
        End If
        Select Case mnDrag
            Case 0, 1
                mafX(mnDrag) = fUserX : mafY(mnDrag) = fUserY
                Return True
            Case 2
                For i As Integer = 0 To 1
                    mafX(i) += fUserX - mfDragX : mafY(i) += fUserY - mfDragY
                Next
                mfDragX = fUserX : mfDragY = fUserY
                Return True
        End Select
        Return False
    End Function

    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If mnState = 1 Then
            mafX(1) = ToUserX(fX) : mafY(1) = ToUserY(fY)
            mnState = 2
            If Not moPicture Is Nothing Then moPicture.GraphChange(Me)
            Return True
        End If
        If mnDrag >= 0 Then
            MouseMove(Button, Shift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
            mnDrag = -1
            If Not moPicture Is Nothing Then moPicture.GraphChange(Me)
            Return True
        End If
        Return False
    End Function

    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return HitTest(fX, fY, fOri_X, fWidth) >= 0
    End Function

    ''' <summary>The line's colour, style and width in its settings dialog; a change is kept with the chart's graphs and drawn.</summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Using oForm As New frmTrendlineSettings
            If Not oForm.ShowMe(mnColor, mnLineStyle, mnLineWidth) Then Return False
        End Using
        If Not moPicture Is Nothing Then
            moPicture.GraphChange(Me)
            moPicture.Refresh()
        End If
        Return True
    End Function

    ''' <summary>The chart zone (scale) and the graph type by their property IDs.</summary>
    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Select Case nPropID
            Case enuGraphProp.enuGraphPropChartZone : Return mnScale
            Case enuGraphProp.enuGraphType : Return mnType
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Select Case nPropID
            Case enuGraphProp.enuGraphPropChartZone : mnScale = CInt(Value)
            Case enuGraphProp.enuGraphType : mnType = CType(Value, enuGraphType)
        End Select
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return mnType
        End Get
    End Property

    Public Overrides Property GraphScale() As Integer
        Get
            Return mnScale
        End Get
        Set(ByVal Value As Integer)
            mnScale = Value
        End Set
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    ''' <summary>Type, scale, the two points, colour, style and width.</summary>
    Public Overrides Function GetSettings() As Byte()
        Dim oMem As New MemoryStream
        Dim oBin As New BinaryWriter(oMem)
        oBin.Write(SETTINGS_VERSION)
        oBin.Write(CInt(mnType))
        oBin.Write(mnScale)
        For i As Integer = 0 To 1
            oBin.Write(mafX(i))
            oBin.Write(mafY(i))
        Next
        oBin.Write(mnColor)
        oBin.Write(CInt(mnLineStyle))
        oBin.Write(mnLineWidth)
        oBin.Flush()
        Return oMem.ToArray()
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        If oSettings Is Nothing OrElse oSettings.Length = 0 Then Exit Sub
        Dim oBin As New BinaryReader(New MemoryStream(oSettings))
        oBin.ReadInt32()
        mnType = CType(oBin.ReadInt32(), enuGraphType)
        mnScale = oBin.ReadInt32()
        For i As Integer = 0 To 1
            mafX(i) = oBin.ReadSingle()
            mafY(i) = oBin.ReadSingle()
        Next
        mnColor = oBin.ReadInt32()
        mnLineStyle = CType(oBin.ReadInt32(), enuLineStyle)
        mnLineWidth = oBin.ReadInt16()
        mnState = 2
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return mnState < 2
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Trendline"
        End Get
    End Property

    ''' <summary>Outdated when neither point lies inside the data's TBO and price window.</summary>
    Public Overrides Function IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        For i As Integer = 0 To 1
            If mafX(i) >= fX1 AndAlso mafX(i) <= fX2 AndAlso mafY(i) >= fY1 AndAlso mafY(i) <= fY2 Then Return False
        Next
        Return True
    End Function

    Public Overrides Property DataObject() As IOTDP
        Get
            Return moDP
        End Get
        Set(ByVal Value As IOTDP)
            moDP = Value
        End Set
    End Property

    Public Overrides ReadOnly Property PictureObject() As IOTPicture
        Get
            Return moPicture
        End Get
    End Property

#End Region

End Class
