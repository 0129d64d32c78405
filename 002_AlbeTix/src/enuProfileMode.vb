<System.Runtime.InteropServices.Guid("457D2F5B-6085-4B7D-BAE9-91E7AE5489D8")>
Public Enum enuProfileMode
    enuInvalid = -1
    ''' <summary>
    ''' EOD is 0, so an unset mode reads as EOD, not as enuInvalid at -1.
    ''' </summary>
    enuEOD = 0
    enuRT
    enuTest
End Enum
