Imports Microsoft.VisualBasic.ComClassAttribute
Imports Microsoft.VisualBasic.MyServices.Internal
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Collections

Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modOTError
Imports OTUtility2008.modAppUtils
Imports OTWeb2008.OTWebService

''' <summary>
''' COM-visible wrapper (ComClass supplies its class and interface IDs) through which COM clients
''' reach the modOTError logging routines. Every method forwards one call and, when the filter
''' accepts an exception, logs it instead of letting it reach the caller.
''' </summary>
<ComClass("BECD0342-6D95-4D42-87B6-1EABED381835", "374662D1-B538-463A-A68B-9C5331988BB4")> Public Class COTWebLib

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, ByVal bSilentReport As Boolean)
        Const PROC As String = "InitError"

        Dim sNativeError As String = String.Empty

        Try
            ' Assigned before modOTError.InitError runs, so the flag keeps its new value even if
            ' that call throws.
            SilentReport = bSilentReport
            modOTError.InitError(sPath, sLogFileName)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            ' The When filter runs before the stack unwinds. FilterNativeException decides whether
            ' to catch, and sNativeError is appended after the managed stack trace. Exceptions it
            ' rejects propagate to the COM caller.
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub

    Public Function ErrorOccurred( _
            ) As Boolean
        Const PROC As String = "ErrorOccurred"

        Dim sNativeError As String = String.Empty

        Try
            ' If modOTError.ErrorOccurred throws and the filter catches it, the function returns
            ' False, the default Boolean.
            ErrorOccurred = modOTError.ErrorOccurred()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Function

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Const PROC As String = "AddFilterException"

        Dim sNativeError As String = String.Empty

        Try
            modOTError.AddFilterException(sExceptionTypeName)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This overload also passes an error number to modOTError.AddFilterException, while the
    ''' single-argument overload passes only the type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Const PROC As String = "AddFilterException"

        Dim sNativeError As String = String.Empty

        Try
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub

End Class
