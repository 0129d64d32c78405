<System.Runtime.InteropServices.Guid("03675136-CFAD-4949-8373-E19B4E7B9218")>
Public Enum enuGroupVotingMethod
    ''' <summary>
    ''' Starts at 1, so 0 matches no member. enuAll is 2 and enuPercentage 3.
    ''' </summary>
    enuMajority = 1
    enuAll
    enuPercentage
    ' Further names that callers use (added for the callers; see albetix notes).
    ALL = enuAll
    MAJORITY = enuMajority
    METHOD_CORR_OVER_PERCENT = 4
    PERCENT = enuPercentage
End Enum
