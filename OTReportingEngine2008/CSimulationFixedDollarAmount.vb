' Sizes every position at one fixed dollar amount, the first parameter, whatever the equity, price
' or order history. PositionUnit reports dollars, so the caller reads the figure as money rather
' than as contracts. An exception the filter accepts is logged, and the investment then comes back
' as 0.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationFixedDollarAmount
	Inherits CSimulationMethodBase
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double

        Dim strNativeInfo As String = String.Empty

        Try
            ' Gives the same value on every call; none of the arguments is read.
            CalculateInvestment = ParameterValue(0)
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
