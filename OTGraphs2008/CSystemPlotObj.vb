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
        Scale = 6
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
    Private mbRange As Boolean
    Private mfRangeMin As Single
    Private mfRangeMax As Single
    Private masLabels() As String = New String() {}

    ''' <summary>
    ''' A figure of kind nKind on zone nZone: records anRecords with values afValues (for a
    ''' histogram Level is the base, for a signal the enuSignals value; for text Text at the first
    ''' record and value).
    ''' </summary>
    Public Sub New(ByVal nKind As enuPlotObjKind, ByVal nZone As enuPCDChartZone, ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
        mnKind = nKind
        mnZone = nZone
        mnScale = nZone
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

    ''' <summary>
    ''' The figure draws in user units (bars and values) through the chart it is put on: the graph
    ''' manager when it is a picture itself (the chart, whose zones are its scales), else oPicture.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moPicture = TryCast(oGraphManager, IOTPicture)
        If moPicture Is Nothing Then moPicture = oPicture
        moDP = oDP
    End Sub

    ''' <summary>The values fMin..fMax span the height of the figure's pane (set for all figures of a plot by its scale).</summary>
    Public Sub SetRange(ByVal fMin As Single, ByVal fMax As Single)
        mbRange = True
        mfRangeMin = fMin
        mfRangeMax = fMax
    End Sub

    ''' <summary>The lowest and highest value of the figure (False when it has none).</summary>
    Public Function GetValueRange(ByRef fMin As Single, ByRef fMax As Single) As Boolean
        Dim bAny As Boolean
        For Each fValue As Single In mafValues
            If Single.IsNaN(fValue) Or Math.Abs(fValue) >= 3.0E+38F Then Continue For
            If Not bAny Then fMin = fValue : fMax = fValue : bAny = True
            fMin = Math.Min(fMin, fValue) : fMax = Math.Max(fMax, fValue)
        Next
        Return bAny
    End Function

    ''' <summary>For a scale figure: the labels at its values (empty labels show the values).</summary>
    Public Property Labels() As String()
        Get
            Return masLabels
        End Get
        Set(ByVal Value As String())
            masLabels = Value
        End Set
    End Property

    Public ReadOnly Property Kind() As enuPlotObjKind
        Get
            Return mnKind
        End Get
    End Property

    Public ReadOnly Property Zone() As enuPCDChartZone
        Get
            Return mnZone
        End Get
    End Property

    Public Overrides Sub Terminate()
        moPicture = Nothing
        moDP = Nothing
    End Sub

    ''' <summary>The bar position (TBO) of a record (past the data, the record number).</summary>
    Private Function BarX(ByVal nRec As Integer) As Single
        Dim oDP As CNSDPBase = TryCast(moDP, CNSDPBase)
        If Not oDP Is Nothing AndAlso nRec >= 0 AndAlso nRec < oDP.NumRec Then Return oDP.TBO(nRec)
        Return nRec
    End Function

    ''' <summary>
    ''' A pane of its own (not price or volume) gets the figure's value range as its user scale, over the
    ''' bars of the price pane; a scale strip gets it from 0 to 1 across.
    ''' </summary>
    Private Sub ScalePane(ByVal nScale As Integer)
        If mnZone = enuPCDChartZone.enuChartZonePricePlot Or mnZone = enuPCDChartZone.enuChartZoneVolumePlot Then Exit Sub
        Dim fMin As Single = mfRangeMin, fMax As Single = mfRangeMax
        If Not mbRange AndAlso Not GetValueRange(fMin, fMax) Then Exit Sub
        If fMax = fMin Then fMin = fMin - 1 : fMax = fMax + 1
        Dim fMargin As Single = (fMax - fMin) * 0.05F
        Dim fOriX As Single = 0, fOriY As Single, fWidth As Single = 1, fHeight As Single
        If mnKind <> enuPlotObjKind.Scale Then moPicture.GetScaleInfo(moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot), True, fOriX, fOriY, fWidth, fHeight)
        Dim nOwn As Integer = moPicture.CreateScale(mnZone, fOriX, fMin - fMargin, fWidth, fMax - fMin + 2 * fMargin)
        moPicture.SetChartAreaUserScaleFrom(mnZone, nOwn)
        moPicture.DestroyScale(nOwn)
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim nCount As Integer = Math.Min(manRecords.Length, mafValues.Length)
        If moPicture Is Nothing OrElse nCount = 0 Then Exit Sub
        Dim nScale As Integer = moPicture.GetScale(mnZone)
        Dim nDrawScale As Integer = moPicture.DrawScale
        Call ScalePane(nScale)
        moPicture.DrawScale = nScale
        moPicture.LineStyle = mnLineStyle
        moPicture.LineWidth = mnLineWidth
        Select Case mnKind
            Case enuPlotObjKind.PolyLine
                Dim afX(nCount - 1) As Single, afY(nCount - 1) As Single
                For i As Integer = 0 To nCount - 1
                    afX(i) = BarX(manRecords(i)) : afY(i) = mafValues(i)
                Next
                moPicture.PolyLine(afX, afY, nCount, mnColor)
            Case enuPlotObjKind.Text
                moPicture.Text(msText, BarX(manRecords(0)), mafValues(0), 0, 0, mnColor, Nothing, 0)
            Case enuPlotObjKind.VerticalMarker
                moPicture.VerticalMarker(0, BarX(manRecords(0)), mafValues(0), BarX(manRecords(0)), mafValues(nCount - 1), mnColor)
            Case enuPlotObjKind.Rectangle
                moPicture.Line(enuLineFlags.B, BarX(manRecords(0)), mafValues(0), BarX(manRecords(nCount - 1)), mafValues(nCount - 1), mnColor)
            Case enuPlotObjKind.Signal
                moPicture.DrawSignal(CType(CInt(mfLevel), enuSignals), BarX(manRecords(0)), mafValues(0))
            Case enuPlotObjKind.Histogram
                For i As Integer = 0 To nCount - 1
                    moPicture.Line(0, BarX(manRecords(i)), mfLevel, BarX(manRecords(i)), mafValues(i), mnColor)
                Next
            Case enuPlotObjKind.Scale
                For i As Integer = 0 To nCount - 1
                    Dim sLabel As String = If(i < masLabels.Length AndAlso Len(masLabels(i)) > 0, masLabels(i), mafValues(i).ToString("0.##"))
                    ' The highest label hangs below its mark and the lowest stands on it, so both stay in the strip.
                    Dim nFormat As enuTextFormat = enuTextFormat.enuTextFormatVCenter
                    If mbRange AndAlso mafValues(i) >= mfRangeMax Then nFormat = enuTextFormat.enuTextFormatTop
                    If mbRange AndAlso mafValues(i) <= mfRangeMin Then nFormat = enuTextFormat.enuTextFormatBottom
                    moPicture.Text(sLabel, 0.1F, mafValues(i), 0, 0, mnColor, Nothing, nFormat)
                Next
        End Select
        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        moPicture.LineWidth = 1
        moPicture.DrawScale = nDrawScale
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
            Case enuGraphProp.enuGraphPropChartZone : Return mnZone
            Case enuGraphProp.enuGraphType : Return Type
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        If nPropID = enuGraphProp.enuGraphPropChartZone Then mnZone = CInt(Value)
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
