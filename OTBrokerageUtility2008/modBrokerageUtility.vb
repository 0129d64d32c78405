' Each public routine forwards to the AlbeTix function of the same name. If that call throws and
' FilterNativeException accepts the exception, it is logged with the native description appended
' and a final False argument. Separately, a module-level counter hands out connection handles.
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' These are thin wrappers over the AlbeTix error-log functions. Each one logs an exception only
''' when FilterNativeException accepts it.
''' </summary>
Public Module modBrokerageUtility

    ''' <summary>
    ''' Shared by every caller in the process and starts at 0, so the first handle handed out is 1.
    ''' </summary>
    Private mnConnectionHandle As Integer


    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sErrDesc As String = String.Empty

        Try
            AlbeTix.InitError(sPath, sLogFileName)

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sErrDesc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Dim sErrDesc As String = String.Empty

        Try
            ' If the call throws and the exception is filtered and logged, the function returns
            ' its default of False.
            ErrorOccurred = AlbeTix.ErrorOccurred()

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sErrDesc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function

    Public Sub ResetError()
        Dim sErrDesc As String = String.Empty

        Try
            AlbeTix.ResetError()

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sErrDesc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sErrDesc As String = String.Empty

        Try
            AlbeTix.AddFilterException(sExceptionTypeName)

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sErrDesc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub

    ''' <summary>
    ''' The overload also passes an error number to AlbeTix along with the type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sErrDesc As String = String.Empty

        Try
            AlbeTix.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sErrDesc)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub


    Friend Function GetConnectionHandle() As Integer

        ' Interlocked.Increment gives concurrent callers distinct values (1, 2, 3, ...) without a
        ' lock; after Integer.MaxValue the value wraps to negative.
        Return Interlocked.Increment(mnConnectionHandle)

    End Function

End Module
