' Callback contract whose single member, UpdatePointer, delivers an enuMousePointers value to a
' listener.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

<System.Runtime.InteropServices.Guid("5188FA74-5BCF-47F1-B4A6-9B56C4BCF9AC")> _
Public Interface INSMouseCB
    Sub UpdatePointer(ByVal nPointer As enuMousePointers)
End Interface
