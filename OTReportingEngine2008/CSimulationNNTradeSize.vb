' Sizes a position in contracts on a straight line keyed by the order's nADV. Parameters 0 and 2
' are the nADV end points, and parameters 1 and 3 are the contract counts at those points.
' PositionUnit reports contracts. An exception the filter accepts is logged, and the result is
' then 0.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationNNTradeSize
	Inherits CSimulationMethodBase
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
        Dim strNativeInfo As String = String.Empty

        Try
            ' Equal end points would make the divisor zero, so the second count is returned.
            If ParameterValue(2) = ParameterValue(0) Then
                CalculateInvestment = ParameterValue(3)
                Exit Function
            End If

            ' CInt rounds only the interpolated step, half to even. With end points 10 and 50,
            ' counts 1 and 5, and nADV 25, the step is 15/40 × 4 = 1.5, which rounds to 2, giving
            ' 3 contracts.
            CalculateInvestment = ParameterValue(1) + CInt((oEquityOrder.nADV - ParameterValue(0)) / (ParameterValue(2) - ParameterValue(0)) * (ParameterValue(3) - ParameterValue(1)))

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
	
End Class
