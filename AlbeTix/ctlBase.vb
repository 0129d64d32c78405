''' <summary>
''' Base user control, the UserControl twin of frmBase: while loaded it registers with goMouse so
''' pointer changes reach it, and on Load it runs InitializeNSComponents and TranslateForm, which
''' subclasses override.
''' </summary>
Public Class ctlBase
    Inherits System.Windows.Forms.UserControl
    Implements INSMouseCB

    ''' <summary>
    ''' Shared by all ctlBase instances: it numbers the keys under which each loaded control
    ''' registers with goMouse, so two controls with the same Name still get distinct keys.
    ''' </summary>
    Private Shared mnUniqueID As Integer
    ''' <summary>
    ''' Set only after AddNotify succeeds, so HandleDestroyed removes a registration only when one
    ''' was made.
    ''' </summary>
    Private mbAddNotify As Boolean
    Private msUniqueID As String

    ''' <summary>
    ''' Both hooks run from Load after the goMouse registration, InitializeNSComponents first and
    ''' then TranslateForm; an exception in either reaches the Load handler's filter.
    ''' </summary>
    Protected Overridable Sub InitializeNSComponents()

    End Sub
    Protected Overridable Sub TranslateForm()

    End Sub

    ''' <summary>
    ''' Places the control where the designer's placeholder label stands (in the label's container), with its size and
    ''' anchors.
    ''' </summary>
    Public Sub SetControlSize(ByVal lblPlaceHolder As System.Windows.Forms.Control)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Without a parent the control is added nowhere, but it still takes the label's bounds
            ' and anchors; the bounds line up only because both controls share the same container.
            If Not lblPlaceHolder.Parent Is Nothing Then lblPlaceHolder.Parent.Controls.Add(Me)
            Me.Bounds = lblPlaceHolder.Bounds
            Me.Anchor = lblPlaceHolder.Anchor
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub ctlBase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sNativeInfo As String = String.Empty
        Try
            If Not DesignMode And goMouse IsNot Nothing Then
                ' For a control named ctlChart with the counter at 2, the key is "ctlChart_2", and
                ' the counter then moves to 3.
                msUniqueID = Me.Name & "_" & mnUniqueID
                goMouse.AddNotify(Me, msUniqueID)
                mbAddNotify = True
                mnUniqueID = mnUniqueID + 1
            End If
            InitializeNSComponents()
            TranslateForm()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlBase_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleDestroyed
        Dim sNativeInfo As String = String.Empty
        Try
            If mbAddNotify AndAlso Not DesignMode AndAlso goMouse IsNot Nothing Then
                goMouse.RemoveNotify(msUniqueID)
                mbAddNotify = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' May be called from a non-UI thread, in which case Invoke marshals the change to the
    ''' control's thread. Before the handle exists Invoke cannot be used, so a pointer change at
    ''' that point is dropped.
    ''' </summary>
    Public Sub UpdatePointer(ByVal nPointer As enuMousePointers) Implements INSMouseCB.UpdatePointer
        Dim sNativeInfo As String = String.Empty
        Try
            If IsHandleCreated Then
                If InvokeRequired Then
                    Invoke(New Action(Of enuMousePointers)(AddressOf SetMousePointer), nPointer)
                Else
                    SetMousePointer(nPointer)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub SetMousePointer(ByVal nPointer As enuMousePointers)
        Cursor = frmBase.ConvertMousePointerToCursor(nPointer)
    End Sub
End Class
