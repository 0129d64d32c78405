Option Strict Off
Option Explicit On

''' <summary>
''' A tool pad docked at one side of the main window (mdiMain.InitToolPads makes one per side): the picture box the
''' docked toolbars are put in, as deep as the toolbars ask (SetPadSize; 0 hides it).
''' </summary>
Public Class CToolPadMDI
    Implements OTToolbars2008.INSToolPad

    Private moPicture As System.Windows.Forms.PictureBox

    Public Sub Initialize(ByVal oPicture As System.Windows.Forms.PictureBox)
        moPicture = oPicture
    End Sub

    Public ReadOnly Property PadControl() As System.Windows.Forms.Control Implements OTToolbars2008.INSToolPad.PadControl
        Get
            Return moPicture
        End Get
    End Property

    ''' <summary>The pad's depth: its width at the left or right side, its height at the top or bottom.</summary>
    Public Sub SetPadSize(ByVal nSize As Integer) Implements OTToolbars2008.INSToolPad.SetPadSize
        If moPicture Is Nothing Then Exit Sub
        Select Case moPicture.Dock
            Case System.Windows.Forms.DockStyle.Left, System.Windows.Forms.DockStyle.Right
                moPicture.Width = Math.Max(nSize, 0)
            Case Else
                moPicture.Height = Math.Max(nSize, 0)
        End Select
        moPicture.Visible = (nSize > 0)
    End Sub

End Class
