' Lifecycle and error-handling entry points that VB6 code calls on the process library. Init
' builds the COT and seasonality data objects from files under AppPath\Database, initializes
' goSecurity and names the calling thread. Dispose later disposes those two objects and clears the
' fields, after which CProcessGlobals returns Nothing for them. InitError, ErrorOccurred and
' ResetError pass straight through to modOTError, and TestErrorHandling raises a deliberate error
' to exercise the logging path. Each method logs an exception instead of raising it only when
' FilterNativeException accepts it.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' ComClass makes the public methods of this class callable from VB6 through its generated class
''' interface.
''' </summary>
<ComClass(CProcessLib.ClassId, CProcessLib.InterfaceId)> _
Public Class CProcessLib
    Implements IDisposable          'Supports dispose - called in VB6 code
    'Supporting multiple interfaces used to be done
    'through the implements command in VB. However,
    'COM classes cannot support more than one interface
    'when dealing with VB6 and ComClass. So this is the
    'hack way to get around that.
    Public Const ClassId As String = "5E6DBC25-5868-439e-9799-DA5838B4D7A2"
    ''' <summary>
    ''' VB6 clients bind to these registered GUIDs, so they must stay fixed for existing callers to
    ''' keep working.
    ''' </summary>
    Public Const InterfaceId As String = "CE0DFBC0-A3CE-4fc8-9E3F-15A8A767B069"

    Public Sub Init()   'Called in VB6 code
        Dim ProcedureName As String = String.Empty
        Try
            modMain.goCOTData = New CCOTData(AppPath & "\Database\cot32.otd", True)
            modMain.goSeasonality = New CSeasonality(AppPath & "\Database\season32.otd", True)
            ' goSecurity is used here without a Nothing check. If it is Nothing, the exception
            ' goes to the filtered catch and the thread naming below is skipped.
            modMain.goSecurity.Initialize() 'May come into play if/when asp.net website version launched
            ' Thread.Name can be set only once, and assigning it again throws
            ' InvalidOperationException. Naming the thread only when it has no name keeps a
            ' repeated Init, or a host thread that is already named, from failing.
            If Threading.Thread.CurrentThread.Name Is Nothing Then
                Threading.Thread.CurrentThread.Name = "Main Thread"
            End If
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub
    Public Sub ReInitialize()           'Call in VB6 code
        Dim ProcedureName As String = String.Empty
        Try
            ' Only the security object is reinitialized. The data objects created by Init are left
            ' as they are.
            If Not goSecurity Is Nothing Then
                modMain.goSecurity.Initialize() 'May come into play if/when asp.net website version launched
            End If
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose     'Called in VB6 code
        Dim ProcedureName As String = String.Empty
        Try
            ' Each object is disposed and then set to Nothing, so a second Dispose call skips both
            ' blocks. An exception while disposing COTData skips the seasonality block.
            If Not goCOTData Is Nothing Then
                modMain.goCOTData.Dispose()
                modMain.goCOTData = Nothing
            End If

            If Not goSeasonality Is Nothing Then
                modMain.goSeasonality.Dispose()
                modMain.goSeasonality = Nothing
            End If
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim ProcedureName As String = String.Empty
        Try
            ' The sPath and sLogFileName values are passed unchanged to modOTError.InitError.
            Call modOTError.InitError(sPath, sLogFileName)
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub
    Public Function ErrorOccurred() As Boolean
        Dim ProcedureName As String = String.Empty
        Try
            ' This returns False when the call throws and the exception is caught, because the
            ' function value is never set.
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Function
    Public Sub ResetError()
        Dim ProcedureName As String = String.Empty
        Try
            Call modOTError.ResetError()
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim ProcedureName As String = String.Empty
        Try
            ' IIf returns Object, so CInt is required under Option Strict. Example: True raises
            ' error number -1 and False raises -2. Err.Raise throws at once, and if the filter
            ' accepts the exception, the catch logs that number through Err.Number.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CProcessLib.TestErrorHandling", "Testing error handling")
        Catch e As Exception When _
            FilterNativeException(IntPtr.Zero, _
                                  ProcedureName)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
        End Try
    End Sub
End Class
