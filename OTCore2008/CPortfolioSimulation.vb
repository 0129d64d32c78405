' Hosts a portfolio simulation window as a child of the main MDI window and runs the equity
' simulation behind it. RunAnalysis, through RunAnalysisEx, loads equity parameters from an ini
' file and sets the test dates with SetTestBoundaries. It then builds one equity-simulation
' calculation per simulation method, computes the curve and keeps the result in moEquity.
' Initialize creates the form and hands it moEquity, so the form receives whatever analysis ran
' before it. Hide tears the form down, and the other members forward to the form.
Imports OTVotingEngine2008
Imports VB = Microsoft.VisualBasic
Imports OTReportingEngine2008
Imports AlbeTix
Imports OTUtility2008
Imports OTLoadSave2008
Imports System.Runtime.InteropServices

<Guid("039C9BA0-499E-4D1C-BDAD-2D3E3E4D03B5")> _
Public Class CPortfolioSimulation

    ''' <summary>
    ''' Created by Initialize and released by Hide; it is Nothing before the first Initialize and
    ''' after Hide.
    ''' </summary>
    Private moFrm As frmPortfolioSimulation
    ''' <summary>
    ''' Result of the latest RunAnalysisEx, and Nothing until an analysis has run.
    ''' </summary>
    Private moEquity As CEquity

    ''' <summary>
    ''' Makes the form a child of hWndmdiMain without a title bar, places and sizes it, hands it the
    ''' stored equity and the caller's data, shows it and returns its window handle. If the filter
    ''' catches an exception, the result is IntPtr.Zero.
    ''' </summary>
    Public Function Initialize(ByVal sIniPath As String, ByVal sProfileName As String, ByRef asAccounts() As String, ByRef asStrategies() As String, _
    ByRef asLists() As String, ByRef atSymbols() As tSymbol, ByRef aoPeriods() As CPeriod, _
    ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByRef aoChart() As IOTGraph, ByRef anSettings() As Byte, _
    ByVal omdiMain As INSGenericCallback, ByVal hWndmdiMain As IntPtr, ByVal nX As Integer, ByVal nY As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bDebug As Boolean) As IntPtr

        Dim sErr As String = String.Empty

        Try

            moFrm = New frmPortfolioSimulation

            MakeChildWindow(moFrm, hWndmdiMain)
            ShowTitleBar(moFrm, False)

            moFrm.Location = New System.Drawing.Point(nX, nY)
            moFrm.Size = New System.Drawing.Size(nWidth, nHeight)

            moFrm.SetEquity(moEquity)
            moFrm.Initialize(sIniPath, sProfileName, atSymbols, asAccounts, asStrategies, asLists, aoPeriods, oDPManager, oSignalWatch, aoChart, anSettings, omdiMain, bDebug)

            moFrm.Show()

            Return moFrm.Handle

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Discards the per-method statistics and returns False if the filter catches an exception.
    ''' </summary>
    Public Function RunAnalysis(ByVal sIniPath As String, ByVal sProfileName As String, ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByRef aoChart() As IOTGraph, ByRef anSettings() As Byte) As Boolean

        Dim sErr As String = String.Empty

        Try

            Dim aoStats() As CEquityStatistics = Nothing

            Return RunAnalysisEx(sIniPath, sProfileName, oDPManager, oSignalWatch, aoChart, anSettings, aoStats)

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Has no handler of its own, so its exceptions reach the caller, such as the filter in
    ''' RunAnalysis. The result is stored in moEquity whatever Boolean CalculateEquityCurve returns.
    ''' </summary>
    Friend Function RunAnalysisEx(ByVal sIniPath As String, ByVal sProfileName As String, ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByRef aoChart() As IOTGraph, ByRef anSettings() As Byte, ByRef aoStats() As CEquityStatistics) As Boolean
        Dim nSimulationMethod As Integer
        Dim oDP As CDP
        Dim oCal As CCalculationsBase()
        Dim oParams As CEquityParameters
        Dim oSimMethod As CSimulationMethodBase
        Dim aoFacts(-1) As Single
        Dim oEq As New CEquity
        Dim oDt As New DataTable
        Dim oDs As DataSet
        Dim oIni As CIni
        Dim bRetVal As Boolean

        oDs = Nothing

        'we're (almost) replicating frmStrategyEdit BuildEqMethodsTable here (can't reuse that code easily)
        'also: profile/name should come from RunAnalysis param, not from ini

        'get equity parameters, results table
        oIni = New CIni(sIniPath, "Ini")
        oParams = oEq.LoadEquityParameters(oIni, "EquityParameters", oDt)
        oParams.sProfile = sProfileName
        oIni.Dispose()

        'init stats & calc arrays
        ReDim aoStats(oEq.SimulationMethods.Count - 1)

        ReDim oCal(oEq.SimulationMethods.Count - 1)
        ' The chart array holds one slot past the methods. With 3 methods, aoStats and oCal span
        ' indexes 0 to 2, and aoChart(3) supplies the data provider at the periodicity and
        ' compression from the parameters.
        oDP = DirectCast(aoChart(oEq.SimulationMethods.Count), AlbeTix.INSChart).DPEx(oParams.nPeriodicity, oParams.nCompression)

        ' Runs before the calculations so that the test dates in oParams are already set when the
        ' curve is computed.
        SetTestBoundaries(oSignalWatch, oDP, oParams)

        'build method calc functions
        ReDim oCal(oEq.SimulationMethods.Count - 1)
        For nSimulationMethod = 0 To oEq.SimulationMethods.Count - 1
            oSimMethod = oEq.SimulationMethods(nSimulationMethod)
            'the calc method selector: we need to specify the simulation method
            ReDim aoFacts(0)
            aoFacts(0) = nSimulationMethod
            oCal(nSimulationMethod) = oDP.GetDPCalculation(enuDPCalculationType.cltEquitySimulation, -1, aoFacts)
            'set the facts label & enable info
            oCal(nSimulationMethod).StringValue(0) = oSimMethod.Name
            oCal(nSimulationMethod).BooleanValue(0) = oSimMethod.Enabled
        Next nSimulationMethod


        bRetVal = oEq.CalculateEquityCurve(oParams, oDPManager, oDP.TradePeriodPC, oSignalWatch, oCal, Nothing, aoStats, False)

        moEquity = oEq

        RunAnalysisEx = bRetVal

    End Function

    ''' <summary>
    ''' Counts the methods on a fresh CEquity, the same count RunAnalysisEx uses to size its arrays
    ''' and to pick aoChart(Count). Returns 0 if the filter catches an exception.
    ''' </summary>
    Public Function NumSimulationMethods() As Integer
        Dim sErr As String = String.Empty

        Try

            Dim oEq As New CEquity

            Return oEq.SimulationMethods.Count

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Hides, terminates, closes and disposes the form in that order, then drops the reference so
    ''' that a repeated call stops at the guard.
    ''' </summary>
    Public Sub Hide()

        Dim sErr As String = String.Empty

        Try

            If moFrm Is Nothing Then Exit Sub

            moFrm.Hide()

            moFrm.Terminate()

            moFrm.Close()

            moFrm.Dispose()

            moFrm = Nothing

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Function GetActiveChartTemplate() As CChartTemplate

        Dim sErr As String = String.Empty

        Try

            If moFrm Is Nothing Then
                GetActiveChartTemplate = Nothing
                Exit Function
            End If

            GetActiveChartTemplate = moFrm.GetActiveChartTemplate

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Friend ReadOnly Property GetForm() As frmPortfolioSimulation
        Get
            Return moFrm
        End Get
    End Property

    ''' <summary>
    ''' Move, Size, Invalidate and DisplayOpenTrades use moFrm without a Nothing check, so they need
    ''' a form from Initialize and no Hide since.
    ''' </summary>
    Public Sub Move(ByVal nX As Integer, ByVal nY As Integer)

        Dim sErr As String = String.Empty

        Try

            moFrm.Location = New System.Drawing.Point(nX, nY)

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Sub Size(ByVal nWidth As Integer, ByVal nHeight As Integer)

        Dim sErr As String = String.Empty

        Try

            moFrm.Size = New System.Drawing.Size(nWidth, nHeight)

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Sub Invalidate()

        Dim sErr As String = String.Empty

        Try

            moFrm.InvalidatePicBox()

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Sub DisplayOpenTrades(ByVal dDate As DateTime)

        Dim sErr As String = String.Empty

        Try

            moFrm.DisplayOpenTrades(dDate)

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the backtest start and end and the forward-test end in oParameters from the analyze
    ''' settings for its periodicity and compression. Without a data provider it leaves them
    ''' unchanged.
    ''' </summary>
    Friend Shared Sub SetTestBoundaries(ByVal oSignalWatch As IOTSignalWatch, ByVal oDP As CNSDPBase, ByRef oParameters As CEquityParameters)
        Dim oTPCalc As INSTradePeriodPC
        Dim soBasicAS As New TypeAnalyzeSettings

        If oDP Is Nothing Then Exit Sub

        'New calculation algorithm: floating BT
        oSignalWatch.GetAnalyzeSettings(oParameters.nPeriodicity, oParameters.nCompression, soBasicAS)
        oTPCalc = oDP.TradePeriod(oParameters.nPeriodicity, oParameters.nCompression)

        'if floating bt (last 'n' bars ending in a specific date)
        If soBasicAS.bFloatingBacktest = True Then
            ' The start is nLenBT - 1 bars before the end, so the window holds nLenBT bars
            ' including the end bar; with nLenBT 100 the start is 99 bars back. The forward test
            ' then ends nLenFT bars after the backtest end.
            oParameters.dBTStartDate = oTPCalc.DateBarsAfter(soBasicAS.dBTEndDate, -(soBasicAS.nLenBT - 1))
            oParameters.dBTEndDate = soBasicAS.dBTEndDate
            oParameters.dFTEndDate = oTPCalc.DateBarsAfter(oParameters.dBTEndDate, soBasicAS.nLenFT)
        Else
            'otherwise fixed bt (fixed start & end dates)
            oParameters.dBTStartDate = soBasicAS.dBTFixedStartDate
            oParameters.dBTEndDate = soBasicAS.dBTFixedEndDate
            ' With fixed dates, the forward test runs up to the current time.
            oParameters.dFTEndDate = Now
        End If

    End Sub

End Class
