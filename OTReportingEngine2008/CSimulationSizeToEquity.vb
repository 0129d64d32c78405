' Sizes each position in contracts as a base count that moves by a fixed step for every whole
' equity threshold gained or lost since the starting balance. CalculateInvestment reads the base,
' threshold and step from the base class ParameterValue and combines them with the run's equity.
' PositionUnit reports contracts. The two Get properties expose the threshold and the step as
' Single through mafParamValue. Each overridden member logs an exception its filter accepts and
' then yields its default value.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationSizeToEquity
	Inherits CSimulationMethodBase
	
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
        Dim strNativeInfo As String = String.Empty

        Dim dReturn As Double
        Dim dblBaseTrade As Double
        Dim dblIncrementThreshold As Double
        Dim dblIncrementAmount As Double
        Dim dblIncrements As Double

        Try
            dblBaseTrade = ParameterValue(0)
            dblIncrementThreshold = ParameterValue(1)
            dblIncrementAmount = ParameterValue(2)

            ' While dEquityAtLastOrder is not above 0, the base count is returned unchanged.
            If oEquityRunDetails.dEquityAtLastOrder > 0 Then
                If dblIncrementThreshold <> 0 Then
                    ' Fix truncates toward zero, so partial thresholds are dropped. A zero
                    ' threshold leaves the count at 0 instead of dividing by zero.
                    dblIncrements = Fix((oEquityRunDetails.dCurrentEquity - oParameters.dblStartingBalance) / dblIncrementThreshold)
                End If
                ' Example: base 1, threshold 5,000, step 1, start 10,000. Equity of 21,000 gives
                ' Fix(2.2) = 2, so 3 contracts; equity of 4,000 gives Fix(-1.2) = -1, so 0
                ' contracts.
                dReturn = dblIncrements * dblIncrementAmount + dblBaseTrade

                ' No lower bound is applied, so a deep enough drawdown returns zero or a negative
                ' count.
                CalculateInvestment = dReturn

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
                PositionUnit = enuPositionUnit.UNIT_CONTRACTS
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
            End Try
			
		End Get
	End Property
	
	Public Overrides ReadOnly Property GetIncrementThreshold() As Single
		Get
            Dim strNativeInfo As String = String.Empty

            Try
                ' ParameterValue(1) is narrowed to Single through mafParamValue.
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
