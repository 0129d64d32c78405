Imports AlbeTix
Imports OTWeb2008
Imports OTUtility2008

''' <summary>
''' Wraps an OTWeb2008.CWebComm. Each public method forwards to it and logs native exceptions
''' instead of passing them to the caller.
''' </summary>
Public Class COTWeb
    Implements IDisposable

    ''' <summary>
    ''' Every method below checks this field for Nothing first, so while it is unset each call
    ''' returns without doing anything or raising an error.
    ''' </summary>
    Private moOTWeb As OTWeb2008.CWebComm

    Public Sub Dispose() Implements IDisposable.Dispose
        Const THIS_PROC As String = "Dispose"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
            If moOTWeb IsNot Nothing Then
                moOTWeb.Dispose()
            End If
            ' This runs only after the inner object's Dispose returns, so it is skipped if that
            ' call throws.
            System.GC.SuppressFinalize(Me)
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub SetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean)
        Const THIS_PROC As String = "SetTradeType"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
            If moOTWeb IsNot Nothing Then
                moOTWeb.SetTradeType(nCustNum, bAutomatic)
            End If
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub SetOrderExecution(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccount As String)
        Const THIS_PROC As String = "SetOrderExecution"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
            If moOTWeb IsNot Nothing Then
                moOTWeb.SetOrderExecution(dOrderDate, nCustNum, sBroker, sAccount)
            End If
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub SendEmail(ByVal nCustNum As Integer)
        Const THIS_PROC As String = "SendEmail"
        Dim sNativeInfo As String = String.Empty
        'Catch any native Win32 structured exceptions (ie. Access Violations) that will not be caught by the VB.NET
        'Try..Catch constructs.
        Try
            If moOTWeb IsNot Nothing Then
                ' Every argument except the customer number is a fixed test value.
                moOTWeb.SendEMail(nCustNum, "tester@mail.example", "Test", "support@vendor.example", "TestUser", "Hello!", "This is a test message.", True)
            End If
        Catch exThis As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
