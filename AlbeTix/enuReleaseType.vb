<System.Runtime.InteropServices.Guid("9AE30C98-B159-482b-9BF0-6C46211258DF")>
Public Enum enuReleaseType
    ''' <summary>
    ''' ALPHARELEASE is 0 and OFFICIALRELEASE is 4, in listed order.
    ''' </summary>
    ALPHARELEASE = 0
    BETARELEASE
    AUTOBUILD
    PRERELEASE
    OFFICIALRELEASE
    ' Further names that callers use (added for the callers; see albetix notes).
    PreRelase = PRERELEASE
    ProductionRelease = OFFICIALRELEASE
    enuBeta = BETARELEASE
End Enum
