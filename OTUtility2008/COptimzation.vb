Option Strict Off
Option Explicit On

''' <summary>Optimisation helpers of the portfolio simulation.</summary>
Public NotInheritable Class COptimzation

    Private Sub New()
    End Sub

    ''' <summary>Number of optimisation runs the parameter rows ask for; Integer.MinValue when a min/max/increment is invalid.</summary>
    ''' <remarks>
    ''' Each row with Optimize set runs Min, Min+Increment, ... up to Max: (Max - Min) / Increment + 1 values;
    ''' the runs are the product of those counts (1 when nothing is optimised). Min above Max, or an
    ''' Increment not above 0, is invalid.
    ''' </remarks>
    Public Shared Function NumIterations(ByVal oParameters As DataView) As Integer
        Dim dIterations As Double = 1
        Dim fMin As Single, fMax As Single, fIncrement As Single

        If oParameters Is Nothing Then Return 1
        For Each oRow As DataRowView In oParameters
            If Not IsDBNull(oRow("Optimize")) AndAlso CBool(oRow("Optimize")) Then
                If IsDBNull(oRow("Min")) Or IsDBNull(oRow("Max")) Or IsDBNull(oRow("Increment")) Then Return Integer.MinValue
                fMin = CSng(oRow("Min"))
                fMax = CSng(oRow("Max"))
                fIncrement = CSng(oRow("Increment"))
                If fMin > fMax Or fIncrement <= 0 Then Return Integer.MinValue
                dIterations *= Math.Floor((CDbl(fMax) - CDbl(fMin)) / fIncrement + 0.000001) + 1
            End If
        Next
        Return CInt(Math.Min(dIterations, Integer.MaxValue))
    End Function

End Class
