Option Strict Off
Option Explicit On

''' <summary>Optimisation helpers of the portfolio simulation.</summary>
Public NotInheritable Class COptimzation

    Private Sub New()
    End Sub

    ''' <summary>Number of optimisation runs the parameter rows ask for; Integer.MinValue when a min/max/increment is invalid.</summary>
    Public Shared Function NumIterations(ByVal oParameters As DataView) As Integer
        Throw New NotImplementedException()
    End Function

End Class
