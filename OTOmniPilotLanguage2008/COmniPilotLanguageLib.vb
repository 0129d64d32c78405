' Exposes the error routines of modOTError as public class members, each wrapping one module call
' in a Try block whose exception filter, FilterNativeException, decides whether the exception is
' caught; caught exceptions are logged with the filter's native-exception text appended after the
' managed stack trace, while uncaught ones propagate to the caller.
Option Strict Off
Option Explicit On
Imports AlbeTix.modOTError

Public Class COmniPilotLanguageLib

    ' Error Handling (shortcuts to modOTError methods)
    <CLSCompliant(False)> Public Sub _InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeException As String = String.Empty
        Try
            Call InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, False)
        End Try
    End Sub

    <CLSCompliant(False)> Public Function _ErrorOccurred() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            ' If ErrorOccurred throws and the filter catches it, nothing is assigned, so the
            ' function returns False.
            _ErrorOccurred = ErrorOccurred()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, False)
        End Try
    End Function

    <CLSCompliant(False)> Public Sub _AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeException As String = String.Empty
        Try
            AddFilterException(sExceptionTypeName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, False)
        End Try
    End Sub

    <CLSCompliant(False)> Public Sub _AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeException As String = String.Empty
        Try
            AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, False)
        End Try
    End Sub

End Class
