Imports System.Runtime.InteropServices

''' <summary>
''' Members have no explicit values, so Horizontal is 0 and Vertical is 1.
''' </summary>
<Guid("9C934D88-8D8E-4B89-94CF-7393F2F4A79B")>
Public Enum ScrollDirection
    Horizontal
    Vertical
End Enum

''' <summary>
''' Scrollbar event handlers must match this signature and receive a ScrollbarEventArgs.
''' </summary>
Public Delegate Sub ScrollbarEventHandler(ByVal sender As Object, ByVal e As ScrollbarEventArgs)

''' <summary>
''' What a scrollbar event hands its handler: the direction and the old and new positions.
''' </summary>
Public Class ScrollbarEventArgs
    Inherits EventArgs

    Public ReadOnly Direction As ScrollDirection
    Public ReadOnly OldValue As Integer
    Public ReadOnly Value As Integer

    Public Sub New(ByVal nDirection As ScrollDirection, ByVal nOldValue As Integer, ByVal nValue As Integer)
        Direction = nDirection
        OldValue = nOldValue
        Value = nValue
    End Sub
End Class
