' Declares the callback contract for listeners to script changes. Each listener exposes a name, a
' settable unique ID and a priority, and receives deletion, change and delegate-update calls.
' VBAScriptChanged delivers types and ProgIDs as two ByRef arrays in one call.
Option Strict On
Option Explicit On 

Imports System
Imports System.Runtime.InteropServices

<Guid("661CB9A3-48F0-48FF-8798-E20A10EA511C")> _
Public Interface IOTVBAScriptNotify
    ReadOnly Property VBAScriptNotifyName() As String

    ''' <summary>
    ''' The only writable one of the three identity properties.
    ''' </summary>
    Property VBAScriptNotifyUniqueID() As Integer

    ReadOnly Property VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority

    Sub VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String)

    Sub VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String)

    Sub VBAScriptChangedFinalCall()

    Sub DelegatesUpdated(ByVal nType As AlbeTix.enuVBACompileProject)
End Interface
