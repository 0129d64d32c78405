''' <summary>
''' Sort data kinds numbered 0 to 2, with single-precision as the default.
''' </summary>
<System.Runtime.InteropServices.Guid("EC63767B-28A8-41f7-AA9E-98C6D088296F")>
Public Enum enuSortType
    enuDataSingle = 0
    enuDataInteger = 1
    enuDataString = 2
End Enum
