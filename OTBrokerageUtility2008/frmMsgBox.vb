' Shows a modal, topmost message box that sizes itself to its text and closes either when OK is
' clicked or when a countdown runs out. Activate_Form measures the caption to estimate how many
' lines it needs. It then sizes the label and the form, records the start time and enables the
' timer, and only after that blocks in ShowDialog. tmrElapsed_Tick reads the timeout and start
' time stored by Activate_Form to update the countdown label and close the form.
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports VB = Microsoft.VisualBasic

Friend Class frmMsgBox

    ''' <summary>
    ''' Timeout in whole seconds, and the start time in seconds since midnight as returned by
    ''' VB.Timer; both are set just before the timer is enabled.
    ''' </summary>
    Private mnTimeoutNumSec As Short
    Private mfTimer As Double

    Public Sub New()
        MyBase.New()
        Try
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub Activate_Form(ByVal sTitle As String, ByVal sCaption As String, ByVal nTimeout As Short)
        Dim nCounter As Integer
        Dim nLineCount As Integer, nLastLinePos As Integer
        Dim nCharHeight As Single, nCaptionHeight As Single
        Dim ctlGraphics As System.Drawing.Graphics = Nothing
        Dim sizeMesg As System.Drawing.SizeF

        Try
            ctlGraphics = Me.CreateGraphics
            Me.Text = sTitle
            sizeMesg = ctlGraphics.MeasureString(sCaption, Me.Font)
            nCharHeight = ctlGraphics.MeasureString("A", Me.Font).Height
            nCaptionHeight = System.Windows.Forms.SystemInformation.CaptionHeight
            ' The count starts at 2, adds one for each carriage return or width wrap, and adds one
            ' more if any break happened; for example, a caption with a single CR gives 2+1+1=4
            ' lines.
            nLineCount = 2
            nLastLinePos = 0
            For nCounter = 1 To Len(sCaption)
                If Asc(Mid(sCaption, nCounter, 1)) = 13 Then
                    nLineCount = nLineCount + 1
                    nLastLinePos = nCounter
                ElseIf ctlGraphics.MeasureString(Mid(sCaption, nLastLinePos + 1, nCounter - nLastLinePos), Me.Font).Width > lblMessage.Width Then
                    nLineCount = nLineCount + 1
                    nLastLinePos = nCounter
                End If
            Next
            If nLastLinePos > 0 Then
                nLineCount = nLineCount + 1
            End If
            lblMessage.Text = sCaption
            ' The height is an estimate: the line count times the height of a single "A".
            lblMessage.Height = nLineCount * nCharHeight
            ' A caption narrower than the label shrinks the label, but never below twice the OK
            ' button width; for example, with a 75-wide button and 100-wide text, the label
            ' becomes 150 wide.
            If sizeMesg.Width < lblMessage.Width Then
                If sizeMesg.Width < cmdOK.Width * 2 Then
                    lblMessage.Width = cmdOK.Width * 2
                Else
                    lblMessage.Width = sizeMesg.Width
                End If
            End If
            ' Adds the non-client border width so the client area ends at the label's right edge.
            Me.Width = lblMessage.Left + lblMessage.Width + (Me.Width - Me.ClientSize.Width)
            cmdOK.Left = (Me.ClientRectangle.Width - cmdOK.Width) / 2
            cmdOK.Top = lblMessage.Top + lblMessage.Height + cmdOK.Height
            ' Adds 20% to the computed height as slack.
            Me.Height = (nCaptionHeight + cmdOK.Top + cmdOK.Height) * 1.2

            ' Puts lblElapsed in the bottom-right corner, sized to fit three digits of countdown.
            sizeMesg = ctlGraphics.MeasureString("000", Me.Font)
            lblElapsed.Left = Me.ClientRectangle.Width - sizeMesg.Width
            lblElapsed.Top = Me.ClientRectangle.Height - sizeMesg.Height

            mnTimeoutNumSec = nTimeout
            mfTimer = VB.Timer
            ' The timer has to be running before ShowDialog, because ShowDialog blocks until the
            ' form closes.
            tmrElapsed.Enabled = True
            Me.TopMost = True
            Me.ShowDialog()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        Finally
            ' Runs only after the dialog has closed, since ShowDialog blocks.
            If ctlGraphics IsNot Nothing Then ctlGraphics.Dispose()
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sErrDesc As String = String.Empty
        Try
            Try
                Try
                    Me.Close()
                Catch ex As Exception
                    LogError(ex, Err.Number, Err.Description, True)
                End Try
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True)
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, True)
        End Try

    End Sub

    Private Sub tmrElapsed_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrElapsed.Tick
        Dim sErrDesc As String = String.Empty
        Dim nTimeElapsed As Double
        Try
            Try
                Try
                    nTimeElapsed = System.Math.Abs(VB.Timer - mfTimer)
                    ' For example, with a timeout of 10 and an elapsed time of 3.7, the label
                    ' shows 7, and the form closes once the elapsed time passes 10.
                    If nTimeElapsed > mnTimeoutNumSec Then
                        Me.Close()
                    Else
                        lblElapsed.Text = mnTimeoutNumSec - Fix(nTimeElapsed)
                    End If
                Catch ex As Exception
                    LogError(ex, Err.Number, Err.Description, True)
                End Try
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True)
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, True)
        End Try

    End Sub
End Class
