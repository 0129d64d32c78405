' Declares user-interface callbacks for a data server. RetryRTLogin returns a Boolean and
' ShowMsgBox an Integer, while Log and EnableAnimation return nothing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("157E2AD2-2183-4DBB-B4DE-FB90058ECFBC")> _
Public Interface IOTUIDataServer
    Function RetryRTLogin(ByVal sMessage As String, ByVal sTitle As String, ByVal bModifySettings As Boolean) As Boolean
    Function ShowMsgBox(ByVal sPrompt As String, ByVal nButtons As Integer, ByVal sTitle As String) As Integer
    Sub Log(ByVal sMessage As String)
    Sub EnableAnimation(ByVal bEnabled As Boolean)
End Interface
