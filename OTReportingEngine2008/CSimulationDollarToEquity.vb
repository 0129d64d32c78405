' Sizes each new position in dollars as a base amount that steps up or down by a fixed amount for
' every whole threshold of equity gained or lost since the starting balance. CalculateInvestment
' reads three settings through the base class ParameterValue (base trade, equity threshold and
' step amount) and combines them with the run's equity. PositionUnit tells the caller the figure
' is dollars. The two Get properties expose the threshold and the step as Single through
' mafParamValue. Each overridden member logs an exception its filter accepts and then yields its
' default value.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationDollarToEquity
	Inherits CSimulationMethodBase
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
        ' Passed to the exception filter and appended to the logged stack trace.
        Dim strNativeInfo As String = String.Empty

        Dim dReturn As Double
        Dim dblBaseTrade As Double
        Dim dabsIncrementThreshold As Double
        Dim dabsIncrementAmount As Double
        Dim dblIncrements As Double

        Try
            dblBaseTrade = ParameterValue(0)
            dabsIncrementThreshold = ParameterValue(1)
            dabsIncrementAmount = ParameterValue(2)

            ' While dEquityAtLastOrder is not above 0, the base trade is returned unchanged.
            If oEquityRunDetails.dEquityAtLastOrder > 0 Then
                If dabsIncrementThreshold <> 0 Then
                    ' Fix truncates toward zero, so only whole thresholds count: with a start of
                    ' 10,000 and a threshold of 1,000, equity 12,500 gives 2 and equity 8,500
                    ' gives -1. A zero threshold skips the division and leaves the count at 0.
                    dblIncrements = Fix((oEquityRunDetails.dCurrentEquity - oParameters.dblStartingBalance) / dabsIncrementThreshold)
                End If
                ' With a step of 500 and a base of 2,000, two increments give 3,000 and minus one
                ' gives 1,500.
                dReturn = dblIncrements * dabsIncrementAmount + dblBaseTrade

                ' A result of 0 or less is never assigned, so the function then returns the Double
                ' default of 0 instead of a negative amount.
                If dReturn > 0 Then
                    CalculateInvestment = dReturn
                End If
            Else
                CalculateInvestment = dblBaseTrade
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
		
	End Function
	
	Public Overrides ReadOnly Property PositionUnit() As enuPositionUnit
		Get
            Dim strNativeInfo As String = String.Empty

            Try
                PositionUnit = enuPositionUnit.UNIT_DOLLARS
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
            End Try
			
		End Get
	End Property
	
	Public Overrides ReadOnly Property GetIncrementThreshold() As Single
		Get
            Dim strNativeInfo As String = String.Empty

            Try
                ' ParameterValue(1) is narrowed to Single here; Option Strict Off lets the
                ' assignment compile without a cast.
                GetIncrementThreshold = mafParamValue(1)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
            End Try
		End Get
	End Property
	
	Public Overrides ReadOnly Property GetPositionIncrement() As Single
		Get
            Dim strNativeInfo As String = String.Empty

            Try
                GetPositionIncrement = mafParamValue(2)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
            End Try
		End Get
	End Property
	''' <summary>The method's parameter values (kept by the base).</summary>
	Private ReadOnly Property mafParamValue(ByVal nIndex As Integer) As Single
		Get
			Return ParameterValue(nIndex)
		End Get
	End Property
	
End Class
