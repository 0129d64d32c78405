''' <summary>
''' Module of the results store that 001 modMain imports. No caller names a member of it.
''' </summary>
Public Module modBarData
End Module
