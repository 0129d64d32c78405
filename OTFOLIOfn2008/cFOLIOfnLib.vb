' Exposes the folio manager to COM clients; ComClass publishes CFOLIOfnLib with fixed class and
' interface GUIDs. InitError prepares the AlbeTix error log and stores the INI path.
' LoadFolioManager stores the broker and symbol objects in modMain's globals and creates the
' frmFolioView held in goFolioManager, which the other members show, hide, query or shut down,
' each doing nothing or returning a default while it is Nothing. Every member wraps its work in a
' Try whose Catch runs only when FilterNativeException returns True and logs through LogError;
' otherwise the exception propagates to the caller.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Runtime.InteropServices

<ComClass("11DE588E-63E5-48A1-9491-762EEA949DCD", "2C9435B4-5127-466D-8392-9E5E98F803AB")> _
Public Class CFOLIOfnLib
    Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, ByVal sINIPath As String)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            'Initialize the routine. Execute when object is first loaded!
            Call AlbeTix.InitError(sPath, sLogFileName)

            ' Stored only if AlbeTix.InitError returned without throwing.
            gsINIPath = sINIPath

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            ' The log text puts the managed stack first and the native details from
            ' sNativeErrorInfo after it; every member below uses the same layout.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Function ErrorOccurred() As Boolean

        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' After a caught exception the function keeps its default value, False.
            ErrorOccurred = AlbeTix.ErrorOccurred

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Function

    Sub ResetError()

        Dim sNativeErrorInfo As String = String.Empty

        Try
            Call AlbeTix.ResetError()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            'Let's explicitly raise an error here (for testing purposes)
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CFOLIOfnLib.TestErrorHandling", "Testing error handling")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Sub LoadFolioManager(ByVal oBrokerComm As INSBrokerComm, ByVal oSymbol As INSSymbol, ByVal nParentFormHandle As Integer)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' These globals are stored even when Initialize later fails.
            goBrokerComm = oBrokerComm
            goSymbol = oSymbol

            goFolioManager = New frmFolioView

            ' nParentFormHandle is passed to Initialize; if Initialize fails, the new form is shut
            ' down and goFolioManager is left Nothing, so later calls see no manager.
            If Not goFolioManager.Initialize(nParentFormHandle, False) Then
                'Shutdown and release everything, errors occurred.
                goFolioManager.Shutdown()
                goFolioManager = Nothing
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Public Sub ShutdownFolioManager()

        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' Clearing the global lets LoadFolioManager be called again and makes the other
            ' members do nothing until then.
            If goFolioManager IsNot Nothing Then
                goFolioManager.Shutdown()
                goFolioManager = Nothing
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Public Sub HideFolioManager()

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goFolioManager IsNot Nothing Then goFolioManager.Hide()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Public Sub ShowFolioManager()

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goFolioManager IsNot Nothing Then
                goFolioManager.Show()
                ' Setting Normal after Show brings a minimized window back at its normal size.
                goFolioManager.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Sub

    Public Function IsFolioManagerVisible() As Boolean

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goFolioManager IsNot Nothing Then
                ' True only when the form is visible and not minimized; with no manager loaded, or
                ' after a caught exception, the function returns False.
                IsFolioManagerVisible = goFolioManager.Visible And Not goFolioManager.WindowState = System.Windows.Forms.FormWindowState.Minimized
            Else
                'Do nothing else...
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try

    End Function

    Public Function SetSecurityPosition(ByVal sSymbol As String, ByVal nOldPosition As enuOrderTransactions) As enuOrderTransactions

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goFolioManager IsNot Nothing Then
                ' Returns the form's answer; with no manager loaded it returns NoPosition, and
                ' after a caught exception it returns the enum's zero value.
                SetSecurityPosition = goFolioManager.SetSecurityPosition(sSymbol, nOldPosition)
            Else
                SetSecurityPosition = enuOrderTransactions.NoPosition
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Function

    Public Function GetCurrentPositions(ByRef asSymbols() As String, ByRef anPositions() As enuOrderTransactions) As Integer

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goFolioManager IsNot Nothing Then
                ' Both arrays are ByRef, so the form can replace them; with no manager loaded they
                ' stay as passed and the function returns 0.
                GetCurrentPositions = goFolioManager.GetCurrentPositions(asSymbols, anPositions)
            Else
                'Leave function as is...
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Function

    Public ReadOnly Property IsManagerLoaded() As Boolean
        Get
            Dim sNativeErrorInfo As String = String.Empty

            Try
                ' return true if goFolioManager is not nothing
                IsManagerLoaded = (goFolioManager IsNot Nothing)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
            End Try

        End Get
    End Property

End Class
