''' <summary>
''' Declares no members, so it holds no functions, state or code to run.
''' </summary>
Public Module VEFunctions2008
End Module
