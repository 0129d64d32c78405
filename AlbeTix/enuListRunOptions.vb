''' <summary>
''' Two choices numbered from 1, so zero matches no member.
''' </summary>
<System.Runtime.InteropServices.Guid("98513A79-1164-44dd-B134-C3DCEB18291B")>
Public Enum enuListRunOptions
    enuCurrentList = 1
    enuAllListsInProfile
End Enum
