''' <summary>
''' Declares an empty module that holds no members, fields or state.
''' </summary>
Public Module modGlobals
End Module
