<System.Runtime.InteropServices.Guid("3657AC75-58B6-4AD2-8984-F0F14FBB1536")>
Public Enum enuPatternDirection
    ''' <summary>
    ''' All values are negative and None is -7, not 0, so zero matches no member.
    ''' </summary>
    enuLongCurrent = -1
    enuLongRecent = -2
    enuLongDistant = -3
    enuShortCurrent = -4
    enuShortRecent = -5
    enuShortDistant = -6
    enuNone = -7
    ' Further names that callers use (added for the callers; see albetix notes).
    NoDirection = enuNone
    PATDIR_NONE = enuNone
    _None = enuNone
End Enum
