Option Strict Off
Option Explicit On

''' <summary>
''' The equity curve of one method of the portfolio simulation: the chart's data (the equity as
''' closing prices) drawn as a line in the method's colour from the shared settings.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawEquityCurveClassId)> _
Public Class CDrawEquityCurve
    Inherits CGraphBase

    ''' <summary>
    ''' Draws one equity curve of the portfolio simulation as a polyline of the data object's
    ''' closing values against their bars' TBO, in a colour and width taken from a settings object
    ''' that several curves may share. Initialize binds the picture and the data, Draw clips the
    ''' requested record range and paints, and Terminate drops both references. The method index,
    ''' periodicity, compression and chart zone travel through the numbered property calls, and the
    ''' curve takes no mouse input.
    ''' </summary>
    Protected moPicture As IOTPicture
    Protected moDP As IOTDP
    Protected moSettings As CDrawSettingsEquityCurve
    Protected mnMethod As Integer
    Protected mnScale As Integer
    Protected mbSelected As Boolean
    Protected mnPeriodicity As enuPeriodicity
    Protected mnCompression As Short

    ''' <summary>
    ''' The settings object passed in is kept as is, so curves built with the same instance share
    ''' colours and width; without one a fresh set is made with nNumMethods + 1 colours, the last
    ''' for the summary.
    ''' </summary>
    Public Sub New(ByVal nNumMethods As Integer, ByVal oSettings As CDrawSettingsEquityCurve)
        MyBase.New()
        moSettings = oSettings
        If moSettings Is Nothing Then moSettings = New CDrawSettingsEquityCurve(nNumMethods)
    End Sub

    ''' <summary>The curve draws in bars and values through the chart it is put on (the graph manager when it is a picture itself).</summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        ' A graph manager that is itself a picture takes precedence over the picture passed in.
        ' The chart zone is read only when no scale was set before, so one given through
        ' SetProperties or GraphScale is kept.
        moPicture = TryCast(oGraphManager, IOTPicture)
        If moPicture Is Nothing Then moPicture = oPicture
        moDP = oDP
        If mnScale = 0 AndAlso Not moPicture Is Nothing Then mnScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)
    End Sub

    Public Overrides Sub Terminate()
        moPicture = Nothing
        moDP = Nothing
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Only a CNSDPBase data object can be drawn; any other data object, or one with no
        ' records, leaves the chart untouched.
        Dim oDP As CNSDPBase = TryCast(moDP, CNSDPBase)
        Dim nFirst, nLast, nCount As Integer
        If moPicture Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
        ' The requested range is clipped to the records held: with 100 records, start -5 and end
        ' 120 draw records 0 to 99, 100 points.
        nFirst = Math.Max(0, nStartRec)
        nLast = Math.Min(oDP.NumRec - 1, nEndRec)
        If nLast < nFirst Then Exit Sub
        nCount = nLast - nFirst + 1
        Dim afX(nCount - 1) As Single, afY(nCount - 1) As Single
        For i As Integer = 0 To nCount - 1
            afX(i) = oDP.TBO(nFirst + i)
            afY(i) = oDP.Close(nFirst + i)
        Next
        ' The picture's scale is swapped for the curve's zone and restored afterwards, so later
        ' drawing on the same picture keeps its own scale; the line width is likewise put back to
        ' 1.
        Dim nDrawScale As Integer = moPicture.DrawScale
        moPicture.DrawScale = mnScale
        ' A selected curve is drawn one unit wider.
        moPicture.LineWidth = CShort(IIf(mbSelected, moSettings.LineWidth + 1, moSettings.LineWidth))
        ' Method indexes past the last one fall back to the summary colour: with 4 methods, method
        ' 7 uses colour 4.
        moPicture.PolyLine(afX, afY, nCount, moSettings.Color(Math.Min(mnMethod, moSettings.NumMethods)))
        moPicture.LineWidth = 1
        moPicture.DrawScale = nDrawScale
    End Sub

    ''' <summary>
    ''' Every mouse handler returns False and changes nothing.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    ''' <summary>The method (enuCAT1), periodicity, compression and chart zone.</summary>
    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Select Case nPropID
            ' enuCAT1 carries the method index that picks the colour in Draw.
            Case enuGraphProp.enuCAT1 : Return mnMethod
            Case enuGraphProp.enuMapPeriodicity : Return mnPeriodicity
            Case enuGraphProp.enuMapCompression : Return mnCompression
            Case enuGraphProp.enuGraphPropChartZone : Return mnScale
            Case enuGraphProp.enuGraphType : Return Type
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Select Case nPropID
            Case enuGraphProp.enuCAT1 : mnMethod = CInt(Value)
            Case enuGraphProp.enuMapPeriodicity : mnPeriodicity = CType(Value, enuPeriodicity)
            Case enuGraphProp.enuMapCompression : mnCompression = CShort(Value)
            Case enuGraphProp.enuGraphPropChartZone : mnScale = CInt(Value)
        End Select
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuGraphTypeEquityCurve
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

    ''' <summary>The shared colour settings.</summary>
    Public Overrides Function GetSettings() As Byte()
        ' The blob is the shared settings' own, so it holds every method's colour, not just this
        ' curve's.
        Return moSettings.GetSettings()
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        ' Applies to the shared object, so every curve holding the same settings changes with it.
        moSettings.SetSettings(oSettings)
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' Empty until a data object is set through Initialize or DataObject.
            Return moDP Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Equity Curve"
        End Get
    End Property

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

End Class
