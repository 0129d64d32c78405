Imports System.Windows.Forms

''' <summary>
''' The progress window of a long data job (download, OmniScan list update): a title, a main and a
''' minor status line, a per-file and an overall progress bar, and Cancel, which calls the
''' caller's cancel delegate.
''' </summary>
Public Class frmBatchDownload
    Inherits Form

    ''' <summary>
    ''' Called with False when the Cancel button is clicked, and with True when the window is closed
    ''' in any other way before Terminate.
    ''' </summary>
    Public Delegate Sub DelegateCancel(ByVal bFormClosed As Boolean)

    Private moCancel As DelegateCancel
    ''' <summary>
    ''' Set by either kind of cancel. FormClosing checks it, so a Cancel click followed by closing
    ''' the window calls the delegate only once.
    ''' </summary>
    Private mbCancelled As Boolean
    ''' <summary>
    ''' Set only by Terminate, so the closing that follows it is not reported as a cancel.
    ''' </summary>
    Private mbTerminating As Boolean
    Private WithEvents lblStatus As New Label
    Private WithEvents lblStatusMinor As New Label
    Private WithEvents pbFile As New ProgressBar
    Private WithEvents pbOverall As New ProgressBar
    Private WithEvents cmdCancel As New Button

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(380, 150)
        Me.ShowInTaskbar = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        lblStatus.SetBounds(10, 10, 360, 18)
        lblStatusMinor.SetBounds(10, 32, 360, 18)
        pbFile.SetBounds(10, 56, 360, 18)
        pbOverall.SetBounds(10, 80, 360, 18)
        cmdCancel.SetBounds(295, 112, 75, 26)
        cmdCancel.Text = "Cancel"
        Me.Controls.AddRange(New Control() {lblStatus, lblStatusMinor, pbFile, pbOverall, cmdCancel})
    End Sub

    ''' <summary>
    ''' Clears the cancel flag before a new job. When the delegate is Nothing, a cancel is only
    ''' recorded in Cancelled.
    ''' </summary>
    Public Sub Initialize(ByVal sTitle As String, ByVal oCancel As DelegateCancel)
        Me.Text = sTitle
        moCancel = oCancel
        mbCancelled = False
    End Sub

    Public ReadOnly Property Cancelled() As Boolean
        Get
            Return mbCancelled
        End Get
    End Property

    Public ReadOnly Property ProgressOverall() As Integer
        Get
            Return pbOverall.Value
        End Get
    End Property

    Public Sub SetCancelable(ByVal bCancelable As Boolean)
        cmdCancel.Enabled = bCancelable
    End Sub

    Public Sub SetStatusMessage(ByVal sMessage As String)
        lblStatus.Text = sMessage
        ' Refresh repaints the label at once instead of waiting for the message loop, so the text
        ' shows even while the caller keeps the UI thread busy.
        lblStatus.Refresh()
    End Sub

    Public Sub SetStatusMessageMinor(ByVal sMessage As String)
        lblStatusMinor.Text = sMessage
        lblStatusMinor.Refresh()
    End Sub

    Public Sub SetProgressFile(ByVal nPercent As Integer)
        ' Clamped to 0..100, the ProgressBar's default range. For example, 150 shows as 100 and -5
        ' shows as 0, so an out-of-range value raises no exception.
        pbFile.Value = Math.Max(0, Math.Min(100, nPercent))
    End Sub

    Public Sub SetProgressOverall(ByVal nPercent As Integer)
        pbOverall.Value = Math.Max(0, Math.Min(100, nPercent))
    End Sub

    ''' <summary>
    ''' Closes the window at the end of the job (no cancel is reported).
    ''' </summary>
    Public Sub Terminate()
        mbTerminating = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        mbCancelled = True
        ' Disabling the button stops a second click from calling the delegate again. The window
        ' stays open until the caller closes it.
        cmdCancel.Enabled = False
        If moCancel IsNot Nothing Then moCancel(False)
    End Sub

    Private Sub frmBatchDownload_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not mbTerminating AndAlso Not mbCancelled Then
            mbCancelled = True
            If moCancel IsNot Nothing Then moCancel(True)
        End If
    End Sub

End Class
