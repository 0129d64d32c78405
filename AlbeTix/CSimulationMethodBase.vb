Option Strict Off
Option Explicit On

''' <summary>
''' Base of the position-sizing methods of the portfolio simulation (OTReportingEngine2008's
''' CSimulation* classes): each supplies CalculateInvestment and its PositionUnit; the base holds the
''' name, the enabled flag and the parameter values, and names the statistics a run reports.
''' </summary>
Public MustInherit Class CSimulationMethodBase

    ''' <summary>
    ''' The statistics of a simulation run; the value doubles as the column index of the summary
    ''' grid (0 to 40).
    ''' </summary>
    Public Enum enuSimulationStat
        ssIsNegotiation = 0
        ssPassed = 1
        ssMethodName = 2
        ssEndingEquity = 3
        ssTotalReturnPerc = 4
        ssReturnDrawdownRatio = 5
        ssTotalOrders = 6
        ssWinningOrders = 7
        ssWinPercent = 8
    End Enum

    Private msName As String
    Private mbEnabled As Boolean = True
    Private mnLibraryID As Integer
    Private mafParameterValue() As Single = New Single() {}

    Public MustOverride Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
    Public MustOverride ReadOnly Property PositionUnit() As enuPositionUnit

    ''' <summary>
    ''' The step in which a position grows, and the threshold above which it does; 0 means any size.
    ''' </summary>
    Public Overridable ReadOnly Property GetPositionIncrement() As Single
        Get
            Return 0
        End Get
    End Property
    Public Overridable ReadOnly Property GetIncrementThreshold() As Single
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The method's display name; the class name until one is set.
    ''' </summary>
    Public Overridable Property Name() As String
        Get
            If String.IsNullOrEmpty(msName) Then Return Me.GetType.Name
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property
    Public Overridable Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbEnabled = Value
        End Set
    End Property
    Public Overridable Property LibraryID() As Integer
        Get
            Return mnLibraryID
        End Get
        Set(ByVal Value As Integer)
            mnLibraryID = Value
        End Set
    End Property
    Public Overridable Property NumParameters() As Integer
        Get
            Return mafParameterValue.Length
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve mafParameterValue(Value - 1)
        End Set
    End Property
    Public Overridable Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Return mafParameterValue(nIndex)
        End Get
        Set(ByVal Value As Single)
            mafParameterValue(nIndex) = Value
        End Set
    End Property

    Public Overridable ReadOnly Property HasAdvancedSettings() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable Sub EditAdvancedSettings()
    End Sub

    ''' <summary>
    ''' Lists a run's statistics in the statistics box: the method, the statistics of the summary grid, then the
    ''' rest of the run's results.
    ''' </summary>
    Public Overridable Sub DisplayStatistics(ByVal ctlStatistics As IOTListBoxOwnerDrawn, ByVal oDP As CNSDPBase, ByVal oCalc As CCalculationsBase, ByVal oStats As CEquityStatistics)
        ctlStatistics.BeginUpdate()
        ctlStatistics.Clear()
        ctlStatistics.Add(Name, "", System.Drawing.FontStyle.Bold, System.Drawing.SystemColors.WindowText)
        ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
        If Not oStats Is Nothing Then
            For eStat As enuSimulationStat = enuSimulationStat.ssEndingEquity To enuSimulationStat.ssWinPercent
                ctlStatistics.Add(GetStatName(eStat), CStr(GetStatValue(oStats, eStat)))
            Next eStat
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
            ctlStatistics.Add(modLocalize.TL("Starting Equity"), Format(oStats.dblStartingEquity, "#,##0.00"))
            ctlStatistics.Add(modLocalize.TL("Average Win"), Format(oStats.dblAvgWinDollar, "#,##0.00"))
            ctlStatistics.Add(modLocalize.TL("Average Loss"), Format(oStats.dblAveLossDollar, "#,##0.00"))
            ctlStatistics.Add(modLocalize.TL("Average Gain %"), Format(oStats.fAvgGainPercent * 100, "0.00"))
            ctlStatistics.Add(modLocalize.TL("Gain Standard Deviation %"), Format(oStats.fGainStandardDeviation * 100, "0.00"))
            ctlStatistics.Add(modLocalize.TL("Maximum Drawdown %"), Format(oStats.fMaxDrawDownPercent * 100, "0.00"))
        End If
        ctlStatistics.EndUpdate()
    End Sub

    Public Shared Function GetStatName(ByVal eStat As enuSimulationStat) As String
        Select Case eStat
            Case enuSimulationStat.ssIsNegotiation : Return modLocalize.TL("Negotiation")
            Case enuSimulationStat.ssPassed : Return modLocalize.TL("Passed")
            Case enuSimulationStat.ssMethodName : Return modLocalize.TL("Method")
            Case enuSimulationStat.ssEndingEquity : Return modLocalize.TL("Ending Equity")
            Case enuSimulationStat.ssTotalReturnPerc : Return modLocalize.TL("Total Return %")
            Case enuSimulationStat.ssReturnDrawdownRatio : Return modLocalize.TL("Return/Drawdown Ratio")
            Case enuSimulationStat.ssTotalOrders : Return modLocalize.TL("Total Orders")
            Case enuSimulationStat.ssWinningOrders : Return modLocalize.TL("Winning Orders")
            Case enuSimulationStat.ssWinPercent : Return modLocalize.TL("Win %")
            Case Else : Return eStat.ToString
        End Select
    End Function

    ''' <summary>A statistic of a run as the summary grid and the print show it (text; empty for a statistic the run does not report).</summary>
    Public Shared Function GetStatValue(ByVal oStats As CEquityStatistics, ByVal eStat As enuSimulationStat) As Object
        If oStats Is Nothing Then Return ""
        Select Case eStat
            Case enuSimulationStat.ssMethodName : Return oStats.sMethodName
            Case enuSimulationStat.ssEndingEquity : Return Format(oStats.dblEndingEquity, "#,##0.00")
            Case enuSimulationStat.ssTotalReturnPerc : Return Format(oStats.fROI * 100, "0.00")
            Case enuSimulationStat.ssReturnDrawdownRatio : Return Format(oStats.fReturnDrawDownRatio, "0.00")
            Case enuSimulationStat.ssTotalOrders : Return CStr(oStats.nNumberOfTrades)
            Case enuSimulationStat.ssWinningOrders : Return CStr(CInt(Math.Round(oStats.nNumberOfTrades * oStats.dblHR)))
            Case enuSimulationStat.ssWinPercent : Return Format(oStats.dblHR * 100, "0.00")
            Case Else : Return ""
        End Select
    End Function
End Class
