''' <summary>
''' Drawing modes 1 to 16, in the same order and values as the Windows binary raster-operation (R2_)
''' codes.
''' </summary>
<System.Runtime.InteropServices.Guid("1582E68F-5B7A-447A-BCB9-8A2204416EF2")>
Public Enum enuPCDDrawMode
    enuDrawBlack = 1
    enuDrawNotMergePen
    enuDrawMaskNotPen
    enuDrawNotCopyPen
    enuDrawMaskPenNot
    enuDrawNot
    enuDrawXorPen
    enuDrawNotMaskPen
    enuDrawMaskPen
    enuDrawNotXorPen
    enuDrawNop
    enuDrawMergeNotPen
    enuDrawCopyPen
    enuDrawMergePenNot
    enuDrawMergePen
    enuDrawWhite
End Enum
