Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Public Class CSimulationKelly
	Inherits CSimulationMethodBase
	
	
	Public Overrides Function CalculateInvestment(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal oParameters As CEquityParameters, ByVal oEquityRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double

		'--------------------------------------------------------------------------------------------------------------------
		' PROCEDURE:	CalculateInvestment()
		'
		' DESCRIPTION:	Determines the maximum dollar amout based on the Kelly-Criterion rule which is calculated based on
		'				past performance on this particular trading system.
		'
		' INPUT:		oDP				:	Data Provider object which holds and we used to extract storage data
		'				nEntryRec		:	Entry record number
		'				oEquityRunDetails:	Status object holding all current equity relevant information
		'               oEquityOrder:       The current order for which we want to calculate investment
		'				aoEquityOrder	:	An array holding all orders placed by the System so far.
		'
		' RETURNS:		Investment amount based on the Kelly criterion.  
		'				Kelly = (Win% - (Loss% / (Avg. Win/Avg. Loss)) * KellyFraction (or constant value)
		'
		' REMARKS:		None
		'--------------------------------------------------------------------------------------------------------------------
		
        Dim strNativeInfo As String = String.Empty

        Dim dblMaxKelly As Double
        Dim dblKelly As Double
        Dim dblKellyFraction As Double
        Dim dblRatio As Double
        Dim dblInvestmentRatio As Double
        Dim dReturn As Double
        Dim dblMaxAllowed As Double

        Dim nPeriod As Integer
        Dim nClosedPositions As Double

        Try
            '// Get parameters //
            '-----------------------------
            dblKellyFraction = ParameterValue(0)
            ' CInt rounds to the nearest integer, with halves going to even, so 2.5 becomes 2.
            nPeriod = CInt(ParameterValue(1))
            dblMaxKelly = ParameterValue(2) ' now goes from .0 to 1, was .25 to 1 then Value / 4

            '// Get values from equityrundetails
            '-----------------------------
            nClosedPositions = oEquityRunDetails.nNumPositionsClosed

            '// if we have no history, or are not within the # of regos, then use the params
            '-----------------------------
            If nClosedPositions >= nPeriod And oEquityRunDetails.dAvgProfit <> 0 And oEquityRunDetails.dAvgLoss <> 0 Then
                '// Calculate kelly values
                '-----------------------------
                dblRatio = oEquityRunDetails.nNumWinners / nClosedPositions
                ' Reached only with at least nPeriod closed positions and a nonzero average profit
                ' and loss. Winners and losers are each divided by all closed positions.
                dblInvestmentRatio = oEquityRunDetails.nNumLosers / nClosedPositions
                ' Example: 6 winners and 4 losers of 10, average profit 200, average loss -100,
                ' parameter 2 of 0.5: (0.6 - 0.4 / 2) * 0.5 = 0.2. With equity 10000 and maximum
                ' loss 500, this gives 4, which is raised to the current price if lower.
                dblKelly = (dblRatio - (dblInvestmentRatio / (oEquityRunDetails.dAvgProfit / Math.Abs(oEquityRunDetails.dAvgLoss)))) * dblMaxKelly


                '// Calculate kelly value based on contract size
                '-----------------------------
                dReturn = (dblKelly * oEquityRunDetails.dCurrentEquity) / (Math.Abs(oEquityRunDetails.dMaximumLoss))

                '// make sure it is at least 1 contract
                '-----------------------------
                If dReturn < oEquityOrder.fCurrentPrice Then dReturn = oEquityOrder.fCurrentPrice


                ' Only allocation mode 1 applies the percent and invested caps. Other modes return
                ' the amount unchanged.
                If oParameters.nAllocationMode = 1 Then
                    ' An amount sitting exactly at the price floor skips both caps.
                    If dReturn > oEquityOrder.fCurrentPrice Then
                        '// Return result like percent of available Equity
                        '-----------------------------
                        If oParameters.bMaxPercent = True Then
                            ' fMaxPercent is a whole percent: 50 halves the amount.
                            dReturn = dReturn * (oParameters.fMaxPercent / 100)
                        End If

                        '//  use reduced dollars invested if returnedamount+dabsinvested > order
                        '-----------------------------
                        dblMaxAllowed = dReturn - oEquityRunDetails.dABSInvested
                        ' dblMaxAllowed falls below dReturn whenever something is already
                        ' invested, so the amount is then reduced by dABSInvested.
                        If dReturn > dblMaxAllowed Then
                            dReturn = dblMaxAllowed
                        End If
                    End If
                    CalculateInvestment = dReturn

                Else   ' replace else

                    CalculateInvestment = dReturn

                End If
            Else

                ' Without enough history, parameter 0 is returned directly as the amount.
                CalculateInvestment = dblKellyFraction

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
