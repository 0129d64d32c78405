' Pointer properties for a form. MouseIcon uses the COM type stdole.IPictureDisp, which is why the
' interface is marked CLSCompliant(False).
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("DE03E6C0-8DB1-4960-9570-C80189C0DAD9")> _
<CLSCompliant(False)> _
Public Interface INSMouseForm
    Property MousePointer() As enuMousePointers
    Property MouseIcon() As stdole.IPictureDisp
End Interface
