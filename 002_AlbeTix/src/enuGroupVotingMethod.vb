<System.Runtime.InteropServices.Guid("03675136-CFAD-4949-8373-E19B4E7B9218")>
Public Enum enuGroupVotingMethod
    ''' <summary>
    ''' Starts at 1, so 0 matches no member. enuAll is 2 and enuPercentage 3.
    ''' </summary>
    enuMajority = 1
    enuAll
    enuPercentage
End Enum
