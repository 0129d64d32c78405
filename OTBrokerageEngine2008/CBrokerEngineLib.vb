Option Strict Off
Option Explicit On

''' <summary>
''' The brokerage engine library's entry object: error log set-up, the engine's licence object (goSecurity)
''' and its broker manager.
''' </summary>
<ComClass(CBrokerEngineLibClassId, CBrokerEngineLibInterfaceId)> _
Public Class CBrokerEngineLib

    Private moBrokerManager As CBrokerManager

    Public Sub New()
        If goSecurity Is Nothing Then goSecurity = New CSecurity
    End Sub

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Call AlbeTix.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Return AlbeTix.modOTError.ErrorOccurred()
    End Function

    Public Sub ResetError()
        Call AlbeTix.modOTError.ResetError()
    End Sub

    ''' <summary>The engine's broker manager (created on first use; Initialize it before use).</summary>
    Public ReadOnly Property BrokerManager() As AlbeTix.IBrokerManager
        Get
            If moBrokerManager Is Nothing Then moBrokerManager = New CBrokerManager
            Return moBrokerManager
        End Get
    End Property

End Class
