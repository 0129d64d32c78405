' Sizes a position as a percentage of current equity, with the percentage read off a straight line
' keyed by the order's nADV. Parameters 0 and 2 are the nADV end points, and parameters 1 and 3
' are the percentages at those points. PositionUnit reports dollars.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationNNPercentOfEquity
	Inherits CSimulationMethodBase
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
		
        Dim strNativeInfo As String = String.Empty

        Try
            ' Equal end points would divide by zero, so the second percentage is applied flat.
            If ParameterValue(2) = ParameterValue(0) Then
                CalculateInvestment = (oEquityRunDetails.dCurrentEquity / 100) * ParameterValue(3)
                Exit Function
            End If

            ' Example: end points 10 and 50, percentages 1 and 5, and nADV 30 give 1 + 20/40 × 4 =
            ' 3%, so equity of 100,000 yields 3,000. An nADV outside the end points is not clamped
            ' and extends the line.
            CalculateInvestment = (oEquityRunDetails.dCurrentEquity / 100) * (ParameterValue(1) + ((oEquityOrder.nADV - ParameterValue(0)) / (ParameterValue(2) - ParameterValue(0)) * (ParameterValue(3) - ParameterValue(1))))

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
	
End Class
