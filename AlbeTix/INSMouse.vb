' Mouse-pointer control: Busy, Done, Reset and HourGlass, pointer and drag properties, and
' AddNotify and RemoveNotify, which take INSMouseCB callbacks keyed by a string that RemoveNotify
' uses to name one.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

<System.Runtime.InteropServices.Guid("9B51DEA9-FFD7-4706-A267-563EE9E5E194")> _
Public Interface INSMouse
    Sub Busy()
    Sub Done()
    Sub Reset()
    Sub HourGlass()

    Property DefaultMousePointer() As enuMousePointers
    Property MouseIcon() As Cursor
    Property Pointer() As enuMousePointers
    Property Dragging() As Boolean
    Property DropSupported() As Boolean

    Sub AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String)
    Sub RemoveNotify(ByVal sKey As String)
End Interface
