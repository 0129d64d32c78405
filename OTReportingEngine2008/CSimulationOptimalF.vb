Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
''' <summary>
''' Dollar sizing from the run's optimal f, scaled by parameter 0 and applied to current equity.
''' </summary>
Public Class CSimulationOptimalF
	Inherits CSimulationMethodBase
	
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double

		'-----------------------------------------------------------------------------------------------------------------
		' PROCEDURE:	CalculateInvestment()
		'
		' DESCRIPTION:	Method to calculate investment for equity based on optimal F
		'
		' INPUT:		oDP				:	Data Provider object which holds and we used to extract storage data
		'				nEntryRec		:	Entry record number
		'				oEquityRunDetails:	Status object holding all current equity relevant information
		'				aoEquityOrder	:	An array holding all orders placed by the System so far.
		'
		' RETURNS:		Investment amount based on Optimal F
		'
		' REMARKS:		None
		'-----------------------------------------------------------------------------------------------------------------
		
        Dim strNativeInfo As String = String.Empty

        Dim dblOptimalF As Double
        Dim dblOptimalResult As Double
        Dim dblMaximumContracts As Double
        Dim dblMaxAllowed As Double

        Try
            dblOptimalF = ParameterValue(0)
            ' Example: equity 50000, dOptimalF 0.2, parameter 0.5 gives 5000.
            dblOptimalResult = oEquityRunDetails.dCurrentEquity * (oEquityRunDetails.dOptimalF * dblOptimalF)

            ' Only allocation mode 1 applies the percent and invested caps. Other modes return the
            ' raw result.
            If oParameters.nAllocationMode = 1 Then
                If oParameters.bMaxPercent = True Then
                    ' fMaxPercent is a whole percent: 50 turns 5000 into 2500.
                    dblMaximumContracts = dblOptimalResult * (oParameters.fMaxPercent / 100)
                Else
                    dblMaximumContracts = dblOptimalResult
                End If
                ' The amount already invested is subtracted from the full result, not from the
                ' percent-capped one, and the smaller of the two wins. With 3000 invested, the
                ' limit is 2000, so 2000 is returned.
                dblMaxAllowed = dblOptimalResult - oEquityRunDetails.dABSInvested

                If dblMaximumContracts > dblMaxAllowed Then
                    dblMaximumContracts = dblMaxAllowed
                End If
                CalculateInvestment = dblMaximumContracts

            Else   ' replace else
                ' // return bestf without checking if percent of equity.
                CalculateInvestment = dblOptimalResult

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
	
End Class
