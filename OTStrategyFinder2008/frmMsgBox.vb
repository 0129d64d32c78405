' Shows a modal message box that sizes itself to its text and closes either when OK is pressed or
' when a timeout runs out. Activate_Form measures the caption, sizes and lays out the label,
' button and countdown label, then saves the timeout and start time before it enables the timer.
' The tick handler reads those two fields to count down and close the form. Activate_Form blocks
' in ShowDialog until the form closes.
Option Strict Off
Option Explicit On

Imports OTUtility2008
Friend Class frmMsgBox

    Dim mnTimeoutNumSec As Short
    Dim mfTimer As Double

    Public Sub New()

        MyBase.New()
        Try

            InitializeComponent()

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Public Sub Activate_Form(ByVal sTitle As String, ByVal sCaption As String, ByVal nTimeout As Short)
        Try
            Dim grDC As System.Drawing.Graphics = Me.CreateGraphics
            Dim lStringWidth, lStringHeight, lCharHeight As Single

            Me.Text = sTitle

            lStringWidth = grDC.MeasureString(sCaption, Me.Font).Width
            lCharHeight = grDC.MeasureString("A", Me.Font).Height


            lStringHeight = System.Windows.Forms.SystemInformation.CaptionHeight

            ' The count starts at 2 rather than 1, so the label always gets one spare line of
            ' height.
            Dim nNumLine As Int32 = 2
            Dim nLastCrLfPos As Int32 = 0

            Dim nIndex As Int32
            ' A new line is counted at each carriage return (code 13), or whenever the text since
            ' the last break grows wider than the label. For "ab", CR, LF, "cd", the count reaches
            ' 3 at the CR, and the check below adds one more, for 4 lines in all.
            For nIndex = 1 To Len(sCaption)

                If Asc(Mid(sCaption, nIndex, 1)) = 13 Then
                    nNumLine = nNumLine + 1
                    nLastCrLfPos = nIndex
                ElseIf grDC.MeasureString(Mid(sCaption, nLastCrLfPos + 1, nIndex - nLastCrLfPos), Me.Font).Width > lblMessage.Width Then
                    nNumLine = nNumLine + 1
                    nLastCrLfPos = nIndex
                End If

            Next nIndex

            If nLastCrLfPos > 0 Then
                nNumLine = nNumLine + 1
            End If

            lblMessage.Text = sCaption
            lblMessage.Height = nNumLine * lCharHeight

            ' The label only ever narrows. Text narrower than the label shrinks it to the text
            ' width, but never below twice the OK button width. With a 75-wide button and 100-wide
            ' text, the label becomes 150.
            If lStringWidth < lblMessage.Width Then
                If lStringWidth < cmdOK.Width * 2 Then
                    lblMessage.Width = cmdOK.Width * 2
                Else
                    lblMessage.Width = lStringWidth
                End If
            End If

            Me.Width = lblMessage.Left + lblMessage.Width
            cmdOK.Left = (Me.ClientRectangle.Width - cmdOK.Width) / 2
            cmdOK.Top = lblMessage.Top + lblMessage.Height + (cmdOK.Height)

            ' Adds the caption bar height to the bottom of the OK button, then scales the sum by
            ' 1.2 to leave a margin.
            Me.Height = (lStringHeight + cmdOK.Top + cmdOK.Height) * 1.2

            ' The countdown label sits at the bottom-right corner, with room for three digits.
            lStringWidth = grDC.MeasureString("000", Me.Font).Width
            lStringHeight = grDC.MeasureString("000", Me.Font).Height

            lblElapsed.Left = Me.ClientRectangle.Width - lStringWidth
            lblElapsed.Top = Me.ClientRectangle.Height - lStringHeight
            grDC.Dispose()

            mnTimeoutNumSec = nTimeout
            mfTimer = DateAndTime.Timer
            ' The timer is enabled only after the timeout and start time are stored, because the
            ' tick handler depends on them.
            tmrElapsed.Enabled = True

            Me.TopMost = True

            Me.ShowDialog()

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Try

            Me.Close()

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub tmrElapsed_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrElapsed.Tick

        Try

            Dim lElapsed As Double

            ' DateAndTime.Timer counts seconds since midnight, and Abs keeps the difference
            ' non-negative.
            lElapsed = System.Math.Abs(DateAndTime.Timer - mfTimer)

            If lElapsed > mnTimeoutNumSec Then
                Me.Close()
                Exit Sub
            End If

            ' Shows the whole seconds left. With a timeout of 10 and 3.7 seconds elapsed, Fix
            ' gives 3, so 7 is shown.
            lblElapsed.Text = mnTimeoutNumSec - Fix(lElapsed)

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

End Class
