''' <summary>
''' Optimization kinds 0 to 2, with enuAny as the zero default.
''' </summary>
<System.Runtime.InteropServices.Guid("372CFE86-7423-44a0-B9B5-D115CF4A6739")>
Public Enum enuStrategyOptimizationType
    enuAny = 0
    enuNonOptimized
    enuOptimized
End Enum
