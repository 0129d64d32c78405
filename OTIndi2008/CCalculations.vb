Option Strict Off
Option Explicit On

''' <summary>
''' Shared storage of the data-period calculations that OTVotingEngine2008 CDP.GetDPCalculation creates: the
''' parameters, the term, and the result arrays (Single, Integer or Date per array index), trend
''' lines and point-and-figure data. Each CCalc_* class names its arrays and parameters and fills
''' them in Calculate.
''' </summary>
Public MustInherit Class CCalcBase
    Inherits CCalculationsBase

    Protected mnTerm As enuTerm = enuTerm.enuTermLong
    Protected mafParam() As Single
    Protected masArrayName() As String
    Protected mafData()() As Single
    Protected manData()() As Integer
    Protected madData()() As Date
    Protected mnNumRec As Integer
    Protected matUpper() As tTrendLine
    Protected matLower() As tTrendLine
    Protected matColumns() As CPNFColumn
    Protected mnNumColumns As Integer
    Protected matBoxes() As CPNFBox
    Protected mnNumBoxes As Integer

    Private mafDefaultParam() As Single

    Protected Sub New(ByVal asArrayName() As String, ByVal afDefaultParam() As Single)
        masArrayName = asArrayName
        mafDefaultParam = afDefaultParam
        mafParam = CType(afDefaultParam.Clone(), Single())
        ReDim mafData(asArrayName.Length - 1)
        ReDim manData(asArrayName.Length - 1)
        ReDim madData(asArrayName.Length - 1)
    End Sub

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sID As String = Name & "_" & CInt(mnTerm)
            For Each fParam As Single In mafParam
                sID &= "_" & fParam.ToString(Globalization.CultureInfo.InvariantCulture)
            Next
            Return sID
        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Return mnTerm
        End Get
        Set(ByVal nTerm As enuTerm)
            mnTerm = nTerm
        End Set
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Return CShort(mafParam.Length)
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Return mafParam(nIndex)
        End Get
        Set(ByVal fValue As Single)
            mafParam(nIndex) = fValue
        End Set
    End Property

    ''' <summary>The value each parameter starts with (OTVotingEngine2008 CTesting resets its calculations to them).</summary>
    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Return mafDefaultParam(nIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Return CShort(masArrayName.Length)
        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Return masArrayName(nArrayIndex)
        End Get
    End Property

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Return mnNumRec
        End Get
    End Property

    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Return mafData(nArrayIndex)(lRec)
        End Get
        Set(ByVal fValue As Single)
            mafData(nArrayIndex)(lRec) = fValue
        End Set
    End Property

    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Return manData(nArrayIndex)(lRec)
        End Get
        Set(ByVal nValue As Integer)
            manData(nArrayIndex)(lRec) = nValue
        End Set
    End Property

    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Return madData(nArrayIndex)(lRec)
        End Get
        Set(ByVal dValue As Date)
            madData(nArrayIndex)(lRec) = dValue
        End Set
    End Property

    ''' <summary>The trend line in force at record lRec: the last one completed (nStop) at or before it.</summary>
    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Dim atLines() As tTrendLine = If(bUpper, matUpper, matLower)
            Dim tLine As tTrendLine
            If atLines IsNot Nothing Then
                For i As Integer = 0 To atLines.Length - 1
                    If atLines(i).nStop <= lRec Then tLine = atLines(i)
                Next
            End If
            Return tLine
        End Get
    End Property

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Short) As Single()
        Return mafData(nArrayIndex)
    End Function

    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Short) As Integer()
        Return manData(nArrayIndex)
    End Function

    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Short) As Date()
        Return madData(nArrayIndex)
    End Function

    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Return If(bUpper, matUpper, matLower)(lTrendLineRec)
    End Function

    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData As Single()())
        atColumns = matColumns : nNumColumns = mnNumColumns
        atBoxes = matBoxes : nNumBoxes = mnNumBoxes
        afData = mafData
    End Sub

    Public Overrides Function Clone() As INSCalculations
        Dim oCopy As CCalcBase = CType(MemberwiseClone(), CCalcBase)
        oCopy.mafParam = CType(mafParam.Clone(), Single())
        oCopy.mafData = CType(mafData.Clone(), Single()())
        oCopy.manData = CType(manData.Clone(), Integer()())
        oCopy.madData = CType(madData.Clone(), Date()())
        Return oCopy
    End Function

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        mafData(nArrayIndex) = afData
        If afData IsNot Nothing Then mnNumRec = afData.Length
    End Sub

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        manData(nArrayIndex) = anData
        If anData IsNot Nothing Then mnNumRec = anData.Length
    End Sub

    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        madData(nArrayIndex) = adData
        If adData IsNot Nothing Then mnNumRec = adData.Length
    End Sub

    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        If bUpper Then
            If matUpper Is Nothing OrElse matUpper.Length <= lTrendLineRec Then ReDim Preserve matUpper(lTrendLineRec)
            matUpper(lTrendLineRec) = nData
        Else
            If matLower Is Nothing OrElse matLower.Length <= lTrendLineRec Then ReDim Preserve matLower(lTrendLineRec)
            matLower(lTrendLineRec) = nData
        End If
    End Sub
End Class

''' <summary>Average true range (Wilder) over ParameterValue(0) bars, in array 0.</summary>
Public Class CCalc_DPVolatility
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"ATR"}, New Single() {14})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPVolatility"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim afATR() As Single = New Single(Math.Max(oDP.NumRec, 1) - 1) {}
        mnNumRec = oDP.NumRec
        If mnNumRec > 0 Then Call New CIndicatorLib().indWildersVolatility(0, mnNumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, CInt(mafParam(0)), afATR)
        mafData(0) = afATR
    End Sub
End Class

''' <summary>Simple moving average of the close over ParameterValue(0) bars, in array 0.</summary>
Public Class CCalc_SimpleMovAvg
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"SMA"}, New Single() {20})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SimpleMovAvg"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim afSMA() As Single = New Single(Math.Max(oDP.NumRec, 1) - 1) {}
        mnNumRec = oDP.NumRec
        If mnNumRec > 0 Then Call New CIndicatorLib().indSimpleMovAvg(0, mnNumRec, oDP.ArrClose, CInt(mafParam(0)), afSMA)
        mafData(0) = afSMA
    End Sub
End Class

''' <summary>Moving median of the close over ParameterValue(0) bars, in array 0.</summary>
Public Class CCalc_DPMedian
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"Median"}, New Single() {20})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPMedian"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim nPeriods As Integer = CInt(mafParam(0)), afClose() As Single = oDP.ArrClose
        mnNumRec = oDP.NumRec
        Dim afMedian() As Single = New Single(Math.Max(mnNumRec, 1) - 1) {}
        If nPeriods >= 1 Then
            Dim afWindow(nPeriods - 1) As Single
            For i As Integer = nPeriods - 1 To mnNumRec - 1
                Array.Copy(afClose, i - nPeriods + 1, afWindow, 0, nPeriods)
                Array.Sort(afWindow)
                afMedian(i) = If(nPeriods Mod 2 = 1, afWindow(nPeriods \ 2), (afWindow(nPeriods \ 2 - 1) + afWindow(nPeriods \ 2)) / 2)
            Next
        End If
        mafData(0) = afMedian
    End Sub
End Class

''' <summary>
''' Trend lines of the term's zigzag (swing as in CCalc_DPZigZags): each pair of successive pivot highs
''' gives an upper line and each pair of pivot lows a lower line (fIntercept is the line's value at
''' record 0). nValid is 1 for a falling upper / rising lower line, nBroken the first record after
''' nStop whose close crosses the line (-1 if none), nStopValid the record of the next pivot of the
''' same kind (the last record for the latest line).
''' </summary>
Public Class CCalc_DPTrendLines
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {}, New Single() {})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPTrendLines"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim oZZ As New CCalc_DPZigZags
        oZZ.Term = mnTerm
        oZZ.Calculate(oDP, 0)
        mnNumRec = oDP.NumRec
        matUpper = Lines(oDP, oZZ.ArrayIntegerData(1), True)
        matLower = Lines(oDP, oZZ.ArrayIntegerData(0), False)
    End Sub

    Private Function Lines(ByVal oDP As IOTDP, ByVal anPivot() As Integer, ByVal bUpper As Boolean) As tTrendLine()
        Dim colPivots As New List(Of Integer)
        For i As Integer = 0 To mnNumRec - 1
            If anPivot(i) >= 0 AndAlso (colPivots.Count = 0 OrElse colPivots(colPivots.Count - 1) <> anPivot(i)) Then colPivots.Add(anPivot(i))
        Next
        Dim afPrice() As Single = If(bUpper, oDP.ArrHigh, oDP.ArrLow), afClose() As Single = oDP.ArrClose
        Dim atLines(Math.Max(colPivots.Count - 1, 0) - 1) As tTrendLine
        For k As Integer = 1 To colPivots.Count - 1
            Dim n1 As Integer = colPivots(k - 1), n2 As Integer = colPivots(k)
            Dim tLine As tTrendLine
            tLine.fSlope = (afPrice(n2) - afPrice(n1)) / (n2 - n1)
            tLine.fIntercept = afPrice(n1) - tLine.fSlope * n1
            tLine.nStart = CShort(Math.Min(n1, Short.MaxValue))
            tLine.nStop = CShort(Math.Min(n2, Short.MaxValue))
            tLine.nValid = If((bUpper AndAlso tLine.fSlope < 0) OrElse (Not bUpper AndAlso tLine.fSlope > 0), 1S, 0S)
            Dim nEnd As Integer = If(k + 1 < colPivots.Count, colPivots(k + 1), mnNumRec - 1)
            tLine.nStopValid = CShort(Math.Min(nEnd, Short.MaxValue))
            tLine.nBroken = -1
            For i As Integer = n2 + 1 To mnNumRec - 1
                Dim fLine As Single = tLine.fIntercept + tLine.fSlope * i
                If (bUpper AndAlso afClose(i) > fLine) OrElse (Not bUpper AndAlso afClose(i) < fLine) Then
                    tLine.nBroken = CShort(Math.Min(i, Short.MaxValue))
                    Exit For
                End If
            Next
            atLines(k - 1) = tLine
        Next
        Return atLines
    End Function
End Class

''' <summary>
''' Zigzag pivots: IntegerData(0, i) is the record of the last pivot low and IntegerData(1, i) that of
''' the last pivot high confirmed by the bars up to i (-1 before the first). A pivot is confirmed
''' once price moves ParameterValue(0) percent away from it; 0 takes the term's swing: 2 % short,
''' 5 % medium, 10 % long.
''' </summary>
Public Class CCalc_DPZigZags
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"PivotLow", "PivotHigh"}, New Single() {0})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPZigZags"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim fPct As Single = mafParam(0)
        If fPct <= 0 Then fPct = If(mnTerm = enuTerm.enuTermShort, 2, If(mnTerm = enuTerm.enuTermMedium, 5, 10))
        Dim afHigh() As Single = oDP.ArrHigh, afLow() As Single = oDP.ArrLow
        mnNumRec = oDP.NumRec
        Dim anLow(Math.Max(mnNumRec, 1) - 1) As Integer, anHigh(Math.Max(mnNumRec, 1) - 1) As Integer
        Dim nLastLow As Integer = -1, nLastHigh As Integer = -1, nDir As Integer = 0, nHi As Integer = 0, nLo As Integer = 0
        For i As Integer = 0 To mnNumRec - 1
            If afHigh(i) > afHigh(nHi) Then nHi = i
            If afLow(i) < afLow(nLo) Then nLo = i
            If nDir >= 0 AndAlso nHi < i AndAlso afLow(i) <= afHigh(nHi) * (1 - fPct / 100) Then
                nLastHigh = nHi : nDir = -1 : nLo = i
            ElseIf nDir <= 0 AndAlso nLo < i AndAlso afHigh(i) >= afLow(nLo) * (1 + fPct / 100) Then
                nLastLow = nLo : nDir = 1 : nHi = i
            End If
            anLow(i) = nLastLow
            anHigh(i) = nLastHigh
        Next
        manData(0) = anLow
        manData(1) = anHigh
    End Sub
End Class

''' <summary>
''' Commitments of Traders net longs of the symbol's commodity (COTDPBase.COTCmdtyData), one array per
''' trader group: commercials, non-commercials, non-reportable. Each bar takes the last weekly report
''' dated on or before it; bars before the first report, and a symbol without COT reports, get 0.
''' </summary>
Public Class CCalc_DPCOTData
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"Commercials", "NonCommercials", "NonReportable"}, New Single() {})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPCOTData"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim oCOT As CCOTCommodityDataBase = If(TypeOf oDP Is COTDPBase, DirectCast(oDP, COTDPBase).COTCmdtyData(), Nothing)
        Dim nReports As Integer = If(oCOT Is Nothing, 0, oCOT.NumReports), nReport As Integer = -1
        mnNumRec = oDP.NumRec
        For k As Integer = 0 To 2
            mafData(k) = New Single(Math.Max(mnNumRec, 1) - 1) {}
        Next
        For i As Integer = 0 To mnNumRec - 1
            Do While nReport + 1 < nReports AndAlso oCOT.ReportDate(nReport + 1) <= oDP.Date(i)
                nReport += 1
            Loop
            If nReport >= 0 Then
                For k As Integer = 0 To 2
                    mafData(k)(i) = oCOT.NetLongs(nReport, k)
                Next
            End If
        Next
    End Sub
End Class

''' <summary>
''' Point-and-figure chart of the bars (checked by OTVotingEngine2008 CTesting.TestPointAndFigure). Parameters:
''' 0 price basis (1 close; 2 high for rising and low for falling boxes; 3 typical price (H+L+C)/3),
''' 1 box size in percent (boxes on a percentage scale from the first record's price), 2 reversal
''' in boxes. nBox is the box's row counted downward from the first record's price (row 0; one box
''' higher is row -1), so a column's anBox(0) (its top row) never exceeds anBox(1) (its bottom row):
''' a rising column lowers anBox(0) as it grows and a falling one raises anBox(1). nColumn and
''' nBoxColIndex place a box in its column, nPriceIndex is the record that filled it and
''' nPriceIndexNextBox the first record that may fill the next box (the same record when that record
''' filled more boxes). A column holds the indexes of its first and last box in the box list. The
''' chart is worked out from record 0 each time, so a new bar changes nothing that came before it.
''' </summary>
Public Class CCalc_PointAndFigure
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {}, New Single() {1, 1, 3})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "PointAndFigure"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim nBasis As Integer = CInt(mafParam(0)), fPct As Single = mafParam(1), nReversal As Integer = Math.Max(CInt(mafParam(2)), 1)
        Dim afHigh() As Single = oDP.ArrHigh, afLow() As Single = oDP.ArrLow, afClose() As Single = oDP.ArrClose
        Dim colBoxes As New List(Of CPNFBox), colColumns As New List(Of CPNFColumn)
        Dim dBase As Double = 0, dStep As Double = Math.Log(1 + fPct / 100)
        Dim nDir As Integer = -1, nTop As Integer = 0, nBottom As Integer = 0

        mnNumRec = oDP.NumRec
        For i As Integer = 0 To If(fPct > 0, mnNumRec - 1, -1)
            Dim fUp As Single = afClose(i), fDown As Single = afClose(i)
            If nBasis = 2 Then
                fUp = afHigh(i) : fDown = afLow(i)
            ElseIf nBasis = 3 Then
                fUp = (afHigh(i) + afLow(i) + afClose(i)) / 3 : fDown = fUp
            End If
            If fUp <= 0 OrElse fDown <= 0 Then Continue For
            If dBase = 0 Then dBase = If(nBasis = 1, afClose(i), (fUp + fDown) / 2)
            ' Highest level reached by the rising price and lowest by the falling one (level = -row).
            Dim nUp As Integer = CInt(Math.Floor(Math.Log(fUp / dBase) / dStep + 0.000001))
            Dim nDown As Integer = CInt(Math.Ceiling(Math.Log(fDown / dBase) / dStep - 0.000001))
            If (nDir = -1 AndAlso nUp >= 1) OrElse (nDir = enuDirection.Down AndAlso nDown >= nBottom AndAlso nUp >= nBottom + nReversal) Then
                ' First column, or a reversal up: boxes from one above the last bottom.
                AddColumn(colColumns, colBoxes, enuDirection.Up, If(nDir = -1, 1, nBottom + 1), nUp, i, dBase, dStep)
                nDir = enuDirection.Up : nTop = nUp : nBottom = -colColumns(colColumns.Count - 1).anBox(1)
            ElseIf (nDir = -1 AndAlso nDown <= -1) OrElse (nDir = enuDirection.Up AndAlso nUp <= nTop AndAlso nDown <= nTop - nReversal) Then
                AddColumn(colColumns, colBoxes, enuDirection.Down, If(nDir = -1, -1, nTop - 1), nDown, i, dBase, dStep)
                nDir = enuDirection.Down : nBottom = nDown : nTop = -colColumns(colColumns.Count - 1).anBox(0)
            ElseIf nDir = enuDirection.Up AndAlso nUp > nTop Then
                AddBoxes(colColumns, colBoxes, nTop + 1, nUp, i, dBase, dStep)
                nTop = nUp
            ElseIf nDir = enuDirection.Down AndAlso nDown < nBottom Then
                AddBoxes(colColumns, colBoxes, nBottom - 1, nDown, i, dBase, dStep)
                nBottom = nDown
            End If
        Next
        matColumns = colColumns.ToArray() : mnNumColumns = colColumns.Count
        matBoxes = colBoxes.ToArray() : mnNumBoxes = colBoxes.Count
    End Sub

    Private Shared Sub AddColumn(ByVal colColumns As List(Of CPNFColumn), ByVal colBoxes As List(Of CPNFBox), ByVal nDirection As enuDirection, ByVal nFromLevel As Integer, ByVal nToLevel As Integer, ByVal nRec As Integer, ByVal dBase As Double, ByVal dStep As Double)
        Dim oColumn As New CPNFColumn
        oColumn.nDirection = nDirection
        oColumn.nFirstBoxIndex = colBoxes.Count
        oColumn.anBox = New Integer() {-nFromLevel, -nFromLevel}
        colColumns.Add(oColumn)
        AddBoxes(colColumns, colBoxes, nFromLevel, nToLevel, nRec, dBase, dStep)
    End Sub

    ''' <summary>Adds the boxes of levels nFromLevel to nToLevel (either way) to the last column.</summary>
    Private Shared Sub AddBoxes(ByVal colColumns As List(Of CPNFColumn), ByVal colBoxes As List(Of CPNFBox), ByVal nFromLevel As Integer, ByVal nToLevel As Integer, ByVal nRec As Integer, ByVal dBase As Double, ByVal dStep As Double)
        Dim oColumn As CPNFColumn = colColumns(colColumns.Count - 1)
        For nLevel As Integer = nFromLevel To nToLevel Step If(nToLevel >= nFromLevel, 1, -1)
            If colBoxes.Count > 0 AndAlso colBoxes(colBoxes.Count - 1).nPriceIndex = nRec Then colBoxes(colBoxes.Count - 1).nPriceIndexNextBox = nRec
            Dim oBox As New CPNFBox
            oBox.nBox = -nLevel
            oBox.nColumn = colColumns.Count - 1
            oBox.nBoxColIndex = oColumn.nNumBoxes
            oBox.nDirection = oColumn.nDirection
            oBox.fBoxPrice = CSng(dBase * Math.Exp(nLevel * dStep))
            oBox.nPriceIndex = nRec
            oBox.nPriceIndexNextBox = nRec + 1
            colBoxes.Add(oBox)
            oColumn.nNumBoxes += 1
            oColumn.nLastBoxIndex = colBoxes.Count - 1
            oColumn.anBox(0) = Math.Min(oColumn.anBox(0), -nLevel)
            oColumn.anBox(1) = Math.Max(oColumn.anBox(1), -nLevel)
        Next
    End Sub
End Class

''' <summary>
''' Swing levels: Support is the low of the last pivot low and Resistance the high of the last pivot
''' high that the bars up to each record confirm (the zigzag of CCalc_DPZigZags with the same term and
''' ParameterValue(0) swing percent); 0 before the first pivot of its kind.
''' </summary>
Public Class CCalc_DPSWLevels
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"Support", "Resistance"}, New Single() {0})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DPSWLevels"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim oZZ As New CCalc_DPZigZags
        oZZ.Term = mnTerm
        oZZ.ParameterValue(0) = mafParam(0)
        oZZ.Calculate(oDP, 0)
        mnNumRec = oDP.NumRec
        Dim anLow() As Integer = oZZ.ArrayIntegerData(0), anHigh() As Integer = oZZ.ArrayIntegerData(1)
        Dim afLow() As Single = oDP.ArrLow, afHigh() As Single = oDP.ArrHigh
        Dim afSupport(Math.Max(mnNumRec, 1) - 1) As Single, afResistance(Math.Max(mnNumRec, 1) - 1) As Single
        For i As Integer = 0 To mnNumRec - 1
            If anLow(i) >= 0 Then afSupport(i) = afLow(anLow(i))
            If anHigh(i) >= 0 Then afResistance(i) = afHigh(anHigh(i))
        Next
        mafData(0) = afSupport
        mafData(1) = afResistance
    End Sub
End Class

''' <summary>
''' Equity curve of simulation method ParameterValue(0) (OTCore2008 frmPortfolioSimulation / CPortfolioSimulation):
''' OTReportingEngine2008 CEquity.CalculateEquityCurve fills it through SetArray*Data (dates in array 0, equity in 1,
''' amount invested in 2) with StringValue(0) the method's name and BooleanValue(0)/(1) its enabled and
''' passed flags. The curve comes from the replayed orders, not from the bars, so Calculate (run again
''' when bars are added) keeps it as it stands.
''' </summary>
Public Class CCalc_EquityCurve
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"Date", "Equity", "Invested"}, New Single() {0})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "EquityCurve"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        mnNumRec = If(madData(0) Is Nothing, 0, madData(0).Length)
    End Sub
End Class

''' <summary>
''' Seasonality of the symbol's commodity (COTDPBase.SeasonalityData) by bar, in array 0. The seasonal
''' values (OTProcess2008 season32.otd, by period number) spread evenly over the calendar year, so 12 values are
''' months, 52 weeks and 365 days: a bar takes value Int((day of year - 1) * NumRecs / days in its year).
''' 0 for a symbol without seasonal values.
''' </summary>
Public Class CCalc_SeasonalityModule
    Inherits CCalcBase

    Public Sub New()
        MyBase.New(New String() {"Seasonality"}, New Single() {})
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SeasonalityModule"
        End Get
    End Property

    Public Overrides Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)
        Dim oSeason As CSeasonalityBase = If(TypeOf oDP Is COTDPBase, DirectCast(oDP, COTDPBase).SeasonalityData(), Nothing)
        Dim nValues As Integer = If(oSeason Is Nothing, 0, oSeason.NumRecs)
        mnNumRec = oDP.NumRec
        Dim afSeason(Math.Max(mnNumRec, 1) - 1) As Single
        For i As Integer = 0 To If(nValues > 0, mnNumRec - 1, -1)
            Dim dDate As Date = oDP.Date(i)
            Dim nDays As Integer = If(Date.IsLeapYear(dDate.Year), 366, 365)
            afSeason(i) = oSeason.Data()((dDate.DayOfYear - 1) * nValues \ nDays)
        Next
        mafData(0) = afSeason
    End Sub
End Class
