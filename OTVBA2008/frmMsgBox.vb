' Shows a topmost modal message box that sizes itself to its text and closes itself after a
' countdown. Activate_Form estimates the line count from measured text, resizes the label and
' form, centres the OK button, then records a start time and enables the timer. The timeout and
' start time are set before the timer starts. tmrElapsed_Tick reads them to show the remaining
' seconds or close the form. Errors are passed to LogError rather than thrown.
Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError

Partial Friend Class frmMsgBox
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Timeout in whole seconds, set by Activate_Form.
    ''' </summary>
    Private mnTimeoutNumSec As Short
    ''' <summary>
    ''' DateAndTime.Timer reading, in seconds, taken when the countdown starts.
    ''' </summary>
    Private mfTimer As Double

    Public Sub New()
        Try
            InitializeComponent()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Does not return until the form closes, because it ends with ShowDialog.
    ''' </summary>
    Public Sub Activate_Form(ByVal sTitle As String, _
                                ByVal sCaption As String, _
                                ByVal nTimeout As Short)

        Try
            Dim g As System.Drawing.Graphics
            g = Me.CreateGraphics()

            'Set Form title
            Me.Text = sTitle

            ' Unwrapped width of the whole caption, used later to narrow the label for short
            ' messages.
            Dim sizeDisplayString As New System.Drawing.SizeF
            sizeDisplayString = g.MeasureString(sCaption, Me.Font)

            Dim sngLineHeight As Single
            sngLineHeight = g.MeasureString("A", Me.Font).Height

            Dim sngTitleBarHeight As Single
            sngTitleBarHeight = SystemInformation.CaptionHeight

            'Set number of lines in the messagebox, including carriage counts
            Dim sngWidth As Single
            ' Counting starts at 2 to leave spare height. A carriage return (code 13) starts a new
            ' line. Text wider than the label also starts a new line, wrapped by character rather
            ' than by word.
            Dim nLineCount As Integer = 2
            Dim nLineStartIndex As Integer = 0
            Dim posX As Integer
            For posX = 1 To Len(sCaption)
                If Asc(Mid$(sCaption, posX, 1)) = 13 Then
                    nLineCount = nLineCount + 1
                    nLineStartIndex = posX
                Else
                    sngWidth = g.MeasureString(Mid$(sCaption, nLineStartIndex + 1, posX - nLineStartIndex), Me.Font).Width
                    If sngWidth > lblMessage.Width Then
                        nLineCount = nLineCount + 1
                        nLineStartIndex = posX
                    End If
                End If
            Next

            ' Adds one more line if any break or wrap happened. Example: one carriage return gives
            ' 2+1+1 = 4 lines.
            If nLineStartIndex > 0 Then nLineCount = nLineCount + 1

            'Set sCaption into message box.
            lblMessage.Text = sCaption

            'Set new height of the messagebox
            lblMessage.Height = CInt(nLineCount * sngLineHeight)

            'Set new width of the messagebox
            If sizeDisplayString.Width < lblMessage.Width Then
                ' Only shrinks the label, never below twice the OK button's width. Example: 60px
                ' of text with a 75px button gives a 150px label.
                If sizeDisplayString.Width < cmdOK.Width * 2 Then
                    lblMessage.Width = cmdOK.Width * 2
                Else
                    lblMessage.Width = CInt(sizeDisplayString.Width)
                End If
            End If
            ' Adds the border width, the difference between outer and client width, so the client
            ' area fits the label.
            Me.Width = lblMessage.Left + lblMessage.Width + (Me.Width - Me.ClientSize.Width)

            'Position OK button
            cmdOK.Left = CInt((Me.ClientRectangle.Width - cmdOK.Width) / 2)
            ' Leaves a gap of one button height below the label.
            cmdOK.Top = lblMessage.Top + lblMessage.Height + cmdOK.Height

            'Set new height of Form
            Me.Height = CInt((sngTitleBarHeight + cmdOK.Top + cmdOK.Height) * 1.2)

            'Set position of the timer label
            sizeDisplayString = g.MeasureString("000", Me.Font)
            ' Places the countdown in the bottom-right corner, with room for three digits.
            lblElapsed.Left = CInt(Me.ClientRectangle.Width - sizeDisplayString.Width)
            lblElapsed.Top = CInt(Me.ClientRectangle.Height - sizeDisplayString.Height)
            g.Dispose()

            'Start timer
            mnTimeoutNumSec = nTimeout
            mfTimer = DateAndTime.Timer
            tmrElapsed.Enabled = True

            'Display form
            Me.TopMost = True
            Me.ShowDialog()

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Try
                    Me.Close()
                Catch ex As Exception
                    LogError(ex, Err.Number, Err.Description, True)
                End Try
            Catch ex2 As Exception
                LogError(ex2, Err.Number, Err.Description, True)
            End Try
        Catch exNative As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes once elapsed time strictly exceeds the timeout; otherwise shows whole seconds left.
    ''' Example: timeout 10, elapsed 9.6 shows 10-9 = 1; elapsed 10.3 closes.
    ''' </summary>
    Private Sub tmrElapsed_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrElapsed.Tick
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Try
                    Dim dElapsed As Double = Math.Abs(DateAndTime.Timer - mfTimer)
                    If dElapsed > mnTimeoutNumSec Then
                        Me.Close()
                        Exit Sub
                    End If
                    lblElapsed.Text = CStr(mnTimeoutNumSec - Fix(dElapsed))
                Catch ex As Exception
                    LogError(ex, Err.Number, Err.Description, True)
                End Try
            Catch ex2 As Exception
                LogError(ex2, Err.Number, Err.Description, True)
            End Try
        Catch exNative As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

End Class
