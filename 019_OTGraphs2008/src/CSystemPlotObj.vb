Option Strict Off
Option Explicit On

''' <summary>
''' One figure a system plots through CSystemPlot (lines, indicator polylines, text, vertical
''' markers, rectangles, histogram bars), kept as records and values and drawn on its chart zone:
''' X is the record's TBO, Y the value.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CSystemPlotObjClassId)> _
Public Class CSystemPlotObj
    Inherits CGraphBase

    Public Enum enuPlotObjKind
        PolyLine = 0
        Text = 1
        VerticalMarker = 2
        Rectangle = 3
        Histogram = 4
        Signal = 5
    End Enum

    Private moPicture As IOTPicture
    Private moDP As IOTDP
    Private mnScale As Integer
    Private mbSelected As Boolean
    Private mnKind As enuPlotObjKind
    Private mnZone As enuPCDChartZone
    Private manRecords() As Integer = New Integer() {}
    Private mafValues() As Single = New Single() {}
    Private mfLevel As Single
    Private msText As String = String.Empty
    Private mnColor As Integer
    Private mnLineStyle As enuLineStyle
    Private mnLineWidth As Short = 1

    ''' <summary>
    ''' A figure of kind nKind on zone nZone: records anRecords with values afValues (for a
    ''' histogram Level is the base, for a signal the enuSignals value; for text Text at the first
    ''' record and value).
    ''' </summary>
    Public Sub New(ByVal nKind As enuPlotObjKind, ByVal nZone As enuPCDChartZone, ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
        mnKind = nKind
        mnZone = nZone
        manRecords = anRecords
        mafValues = afValues
        mnColor = nColor
        mnLineStyle = nLineStyle
        mnLineWidth = nLineWidth
    End Sub

    Public Property Text() As String
        Get
            Return msText
        End Get
        Set(ByVal Value As String)
            msText = Value
        End Set
    End Property

    Public Property Level() As Single
        Get
            Return mfLevel
        End Get
        Set(ByVal Value As Single)
            mfLevel = Value
        End Set
    End Property

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moPicture = oPicture
        moDP = oDP
        If Not moPicture Is Nothing Then mnScale = moPicture.GetScale(mnZone)
    End Sub

    Public Overrides Sub Terminate()
        moPicture = Nothing
        moDP = Nothing
    End Sub

    Private Function DevX(ByVal nRec As Integer) As Single
        Dim oDP As CNSDPBase = TryCast(moDP, CNSDPBase)
        Dim fTBO As Single = nRec
        If Not oDP Is Nothing AndAlso nRec >= 0 AndAlso nRec < oDP.NumRec Then fTBO = oDP.TBO(nRec)
        Return moPicture.XUserToDev(fTBO, mnScale)
    End Function

    Private Function DevY(ByVal fValue As Single) As Single
        Return moPicture.YUserToDev(fValue, mnScale)
    End Function

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim nCount As Integer = Math.Min(manRecords.Length, mafValues.Length)
        If moPicture Is Nothing OrElse nCount = 0 Then Exit Sub
        moPicture.LineStyle = mnLineStyle
        moPicture.LineWidth = mnLineWidth
        Select Case mnKind
            Case enuPlotObjKind.PolyLine
                Dim afX(nCount - 1) As Single, afY(nCount - 1) As Single
                For i As Integer = 0 To nCount - 1
                    afX(i) = DevX(manRecords(i)) : afY(i) = DevY(mafValues(i))
                Next
                moPicture.PolyLine(afX, afY, nCount, mnColor)
            Case enuPlotObjKind.Text
                moPicture.Text(msText, DevX(manRecords(0)), DevY(mafValues(0)), moPicture.TextWidth(msText), moPicture.TextHeight(msText), mnColor, Nothing, 0)
            Case enuPlotObjKind.VerticalMarker
                moPicture.Line(0, DevX(manRecords(0)), DevY(mafValues(0)), DevX(manRecords(0)), DevY(mafValues(nCount - 1)), mnColor)
            Case enuPlotObjKind.Rectangle
                Dim fX1 As Single = DevX(manRecords(0)), fX2 As Single = DevX(manRecords(nCount - 1))
                Dim fY1 As Single = DevY(mafValues(0)), fY2 As Single = DevY(mafValues(nCount - 1))
                moPicture.Line(0, fX1, fY1, fX2, fY1, mnColor)
                moPicture.Line(0, fX2, fY1, fX2, fY2, mnColor)
                moPicture.Line(0, fX2, fY2, fX1, fY2, mnColor)
                moPicture.Line(0, fX1, fY2, fX1, fY1, mnColor)
            Case enuPlotObjKind.Signal
                moPicture.DrawSignal(CType(CInt(mfLevel), enuSignals), DevX(manRecords(0)), DevY(mafValues(0)))
            Case enuPlotObjKind.Histogram
                For i As Integer = 0 To nCount - 1
                    moPicture.Line(0, DevX(manRecords(i)), DevY(mfLevel), DevX(manRecords(i)), DevY(mafValues(i)), mnColor)
                Next
        End Select
    End Sub

    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Select Case nPropID
            Case enuGraphProp.enuGraphPropChartZone : Return mnScale
            Case enuGraphProp.enuGraphType : Return Type
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        If nPropID = enuGraphProp.enuGraphPropChartZone Then mnScale = CInt(Value)
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuGraphTypeSystem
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

    ''' <summary>A system's figures are plotted again on each calculation and are not stored.</summary>
    Public Overrides Function GetSettings() As Byte()
        Return New Byte() {}
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return Math.Min(manRecords.Length, mafValues.Length) = 0
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "System Plot"
        End Get
    End Property

End Class
