' Exposes a COM-visible class with one method, StartApp, which uses the same native-exception
' filter and LogError pattern as the library's other entry points; its Try block holds no
' statements.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices ' used for passing general parameters 
Imports AlbeTix

<Microsoft.VisualBasic.ComClass("67F413C7-13D5-4FD6-B47B-CAF1ADF966D8", "8C7ECDCB-FE39-476E-B21F-AED05EF85699")> _
Public Class CTesting
    Sub StartApp()

        Dim sNativeErrorInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub
End Class
