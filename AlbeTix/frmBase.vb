' Base form that registers each loaded instance with the shared goMouse object, passing itself as
' the INSMouseCB callback under a per-instance key, and removes that registration when the form
' closes. Load then runs the InitializeNSComponents and TranslateForm hooks, which derived forms
' override. UpdatePointer moves cursor changes onto the form's UI thread. Two shared helpers map
' between enuMousePointers values and Windows Forms cursors.
Imports System.Runtime.InteropServices

Public Class frmBase
    Implements INSMouseCB

    ''' <summary>
    ''' Shared by all frmBase instances and starting at 0. For example, loading frmMain, then
    ''' frmOrders, then frmMain again produces the keys frmMain_0, frmOrders_1 and frmMain_2.
    ''' </summary>
    Private Shared mnUniqueID As Integer
    ''' <summary>
    ''' True only while this instance holds a registration, so closing removes exactly what loading
    ''' added.
    ''' </summary>
    Private mbAddNotify As Boolean
    Private msUniqueID As String

    Protected Overridable Sub InitializeNSComponents()

    End Sub
    Protected Overridable Sub TranslateForm()

    End Sub
    Public Sub TestTranslation()
        Dim sNativeInfo As String = String.Empty
        Try
            TranslateForm()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Private Sub frmBase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sNativeInfo As String = String.Empty
        Try
            ' Registration is skipped in the designer and when goMouse is Nothing. The flag and
            ' counter change only after AddNotify returns, so an AddNotify that throws leaves
            ' nothing for close to remove.
            If Not DesignMode And goMouse IsNot Nothing Then
                msUniqueID = Me.Name & "_" & mnUniqueID
                goMouse.AddNotify(Me, msUniqueID)
                mbAddNotify = True
                mnUniqueID = mnUniqueID + 1
            End If
            ' The hooks run after registration. If either one throws, mbAddNotify is already True,
            ' so FormClosed still unregisters the form.
            InitializeNSComponents()
            TranslateForm()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub frmBase_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim sNativeInfo As String = String.Empty
        Try
            If mbAddNotify AndAlso Not DesignMode AndAlso goMouse IsNot Nothing Then
                goMouse.RemoveNotify(msUniqueID)
                ' Resetting the flag prevents a second RemoveNotify if the closed handler runs
                ' again.
                mbAddNotify = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Delegate Sub delSetMousePointer(ByVal nPointer As enuMousePointers)

    Public Sub UpdatePointer(ByVal nPointer As enuMousePointers) Implements INSMouseCB.UpdatePointer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Invoke cannot marshal without a window handle, so calls made before the handle
            ' exists or after it is destroyed are silently ignored.
            If IsHandleCreated Then
                If InvokeRequired Then
                    ' Invoke is synchronous, so the calling thread waits until the UI thread has
                    ' set Cursor.
                    Invoke(New delSetMousePointer(AddressOf SetMousePointer), nPointer)
                Else
                    SetMousePointer(nPointer)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Private Sub SetMousePointer(ByVal nPointer As enuMousePointers)
        Cursor = ConvertMousePointerToCursor(nPointer)
    End Sub
    Public Shared Function ConvertMousePointerToCursor(ByVal nPointer As enuMousePointers) As Windows.Forms.Cursor
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nPointer
                Case enuMousePointers.enuArrow
                    : Return Cursors.Arrow
                Case enuMousePointers.enuArrowHourGlass
                    : Return Cursors.AppStarting
                Case enuMousePointers.enuArrowQuestion
                    : Return Cursors.Help
                Case enuMousePointers.enuCrossHair
                    : Return Cursors.Cross
                ' enuCustom has no matching Cursors value and maps to Cursors.Default, so
                ' converting back yields enuDefault, not enuCustom.
                Case enuMousePointers.enuCustom
                    : Return Cursors.Default
                Case enuMousePointers.enuDefault
                    : Return Cursors.Default
                Case enuMousePointers.enuHourGlass
                    : Return Cursors.WaitCursor
                Case enuMousePointers.enuUpArrow
                    : Return Cursors.UpArrow
                Case enuMousePointers.enuIBeam
                    : Return Cursors.IBeam
                Case enuMousePointers.enuNoDrop
                    : Return Cursors.No
                Case enuMousePointers.enuSizeAll
                    : Return Cursors.SizeAll
                Case enuMousePointers.enuSizeNESW
                    : Return Cursors.SizeNESW
                Case enuMousePointers.enuSizeNS
                    : Return Cursors.SizeNS
                Case enuMousePointers.enuSizeNWSE
                    : Return Cursors.SizeNWSE
                Case enuMousePointers.enuSizeWE
                    : Return Cursors.SizeWE
                Case Else
                    : Return Cursors.Default
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
        ' Reached only after the filter catches an exception, in which case callers get Nothing
        ' instead of a cursor.
        Return Nothing
    End Function
    Public Shared Function ConvertCursorToMousePointer(ByVal oCursor As Windows.Forms.Cursor) As enuMousePointers
        Dim sNativeInfo As String = String.Empty
        Try
            ' Cursors not in the list, including custom ones, fall through to enuDefault.
            Select Case oCursor
                Case Cursors.Arrow : Return enuMousePointers.enuArrow
                Case Cursors.AppStarting : Return enuMousePointers.enuArrowHourGlass
                Case Cursors.Help : Return enuMousePointers.enuArrowQuestion
                Case Cursors.Cross : Return enuMousePointers.enuCrossHair
                Case Cursors.Default : Return enuMousePointers.enuDefault
                Case Cursors.Default : Return enuMousePointers.enuDefault
                Case Cursors.WaitCursor : Return enuMousePointers.enuHourGlass
                Case Cursors.UpArrow : Return enuMousePointers.enuUpArrow
                Case Cursors.IBeam : Return enuMousePointers.enuIBeam
                Case Cursors.No : Return enuMousePointers.enuNoDrop
                Case Cursors.SizeAll : Return enuMousePointers.enuSizeAll
                Case Cursors.SizeNESW : Return enuMousePointers.enuSizeNESW
                Case Cursors.SizeNS : Return enuMousePointers.enuSizeNS
                Case Cursors.SizeNWSE : Return enuMousePointers.enuSizeNWSE
                Case Cursors.SizeWE : Return enuMousePointers.enuSizeWE
                Case Else : Return enuMousePointers.enuDefault
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' After a caught exception the function ends without a Return, so it yields the enum's
            ' zero value.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
