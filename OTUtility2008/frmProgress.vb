''' <summary>
''' Shows a progress bar with a message inside another window. Initialize sets the bar's range, the
''' title and the host window handle and hides Close; the Load handler then reparents the form into
''' that window and centres it there, so Initialize has to come before the form is first shown.
''' UpdateProgress moves the bar and reveals Close only once the maximum is reached, and Message
''' reads and writes the label text.
''' </summary>
Public Class frmProgress

#Region "Class Variables"

    ''' <summary>
    ''' Handle of the window that hosts this form; stored by Initialize and read only by the Load
    ''' handler.
    ''' </summary>
    Private mnParentHandle As IntPtr

#End Region

#Region "Class Methods"

    Public Sub Initialize(ByVal nMinValue As Integer, ByVal nMaxValue As Integer, ByVal nParentHandle As IntPtr, ByVal sTitle As String)

        Const sPROCEDURE_NAME As String = "Initialize"
        Dim sNativeStackTrace As String = String.Empty

        Try
            pbMainProgress.Minimum = nMinValue
            pbMainProgress.Maximum = nMaxValue
            mnParentHandle = nParentHandle

            Me.Text = sTitle
            ' Kept hidden until UpdateProgress reaches the maximum, so this button cannot close
            ' the form partway through.
            cmdClose.Visible = False

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        
        End Try

    End Sub

    Protected Overrides Sub TranslateForm()

        Me.cmdClose.Text = AlbeTix.modLocalize.TL("&Close")

    End Sub

#End Region

#Region "Class Events"

    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        
        Const sPROCEDURE_NAME As String = "frmProgress_Load"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            ' Attaches the form to the stored host window and then centres it on that window; this
            ' runs on Load because it needs the form's own handle.
            Call SetParent(Me.Handle, mnParentHandle)
            Call CenterWindow(Me.Handle, mnParentHandle, True)
        
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Const sPROCEDURE_NAME As String = "cmdClose_Click"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            Me.Close()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        
        End Try

    End Sub

#End Region

#Region "Class Properties"

    Public Sub UpdateProgress(ByVal nStep As Integer)
        
        Const sPROCEDURE_NAME As String = "UpdateProgress"
        Dim sNativeStackTrace As String = String.Empty
        
        Try
            ' ProgressBar rejects a value outside Minimum to Maximum with
            ' ArgumentOutOfRangeException; for example, after Initialize(0, 50), step 49 leaves
            ' Close hidden and step 50 shows it, while any later smaller step hides it again.
            pbMainProgress.Value = nStep
            cmdClose.Visible = (pbMainProgress.Value = pbMainProgress.Maximum)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        
        End Try

    End Sub

    Public Property Message() As String
        
        Get
            
            Const sPROCEDURE_NAME As String = "Message:Get"
            Dim sNativeStackTrace As String = String.Empty
            
            Try
                ' Assigning to the property name sets the Get's return value; if the read fails
                ' and is caught, Nothing is returned.
                Message = lblMessage.Text

            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStackTrace)
                
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            
            End Try

        End Get

        Set(ByVal value As String)
            
            lblMessage.Text = value

        End Set

    End Property

#End Region

End Class
