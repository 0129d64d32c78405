' Part of the main MDI form class: it exposes the checked state of the mnuViewFL menu item as a
' property, and each member uses the same guarded Catch, whose strNativeExceptionInfo text is
' appended to the stack trace passed to LogError.
Imports VB = Microsoft.VisualBasic

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTProcess2008
Imports OTVotingEngine2008
Imports OTVBA2008
Imports OTGraphs2008
Imports OTReportingEngine2008
Imports OTIndicators2008
Imports OTLoadSave2008
Imports C1.Win.C1TrueDBGrid
Imports OTToolbars2008
Imports OTStrategyWizard2008


Partial Public Class mdiMain
    Inherits System.Windows.Forms.Form
    Implements AlbeTix.IOTProcessStatus


    Public Property mnuViewFLChecked() As Boolean
        Get
            Dim strNativeExceptionInfo As String = String.Empty
            Dim bReturnValue As Boolean

            ' The When filter runs before the stack unwinds, so only exceptions that
            ' FilterNativeException accepts are logged here; any other exception propagates to the
            ' caller.
            Try
                bReturnValue = Me.mnuViewFL.Checked
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeExceptionInfo)
                ' Err is filled from ex on entering the Catch, so Err.Number and Err.Description
                ' describe the same exception.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo, False)
            End Try

            ' If reading Checked throws and the exception is caught, bReturnValue keeps its
            ' default, so the getter reports False.
            Return bReturnValue
        End Get
        Set(ByVal bChecked As Boolean)
            ' The setter has no handler, so an exception from setting Checked reaches the caller.
            Me.mnuViewFL.Checked = bChecked
        End Set
    End Property

    Public Sub CalculateClientAreaOffsets()
        Dim strNativeExceptionInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo, False)
        End Try

    End Sub

    Public Property GameDocksVisible() As Boolean
        Get
            Dim strNativeExceptionInfo As String = String.Empty
            Dim bReturnvalue As Boolean

            Try

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo, False)
            End Try

            Return bReturnvalue
        End Get
        Set(ByVal bVisible As Boolean)

        End Set
    End Property


End Class
