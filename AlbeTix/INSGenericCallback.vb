' Declares a single callback that receives an Integer ID.
Option Strict On
Imports System.Runtime.InteropServices
<Guid("24ABD3C2-D918-4D8D-8D7D-D6F1EA36342F")> _
Public Interface INSGenericCallback
    Sub MyCallback(ByVal nID As Integer)
End Interface
