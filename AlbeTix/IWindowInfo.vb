' Declares read-only access to a window's handle and its position and size as integers.
Imports System.Runtime.InteropServices

<Guid("D389ABCB-C323-4444-8401-5538F61E69E8")>
Public Interface IWindowInfo
    ReadOnly Property Handle() As Integer
    ReadOnly Property Left() As Integer
    ReadOnly Property Top() As Integer
    ReadOnly Property Width() As Integer
    ReadOnly Property Height() As Integer
End Interface
