Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' Base form of every toolbar. A toolbar form places its controls through moToolBar (SetPos,
''' Allow) in InitTBControls, and CToolBars docks it into a pad of the main window or lets it float.
''' The controls keep their tooltip text in Tag (TranslateForm); UpdateToolTips shows it.
''' </summary>
Public Class frmTBBase
    Inherits AlbeTix.frmBase

    Friend moToolBar As CToolBar
    Private mlblDescription As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        moToolBar = New CToolBar(True)
        moToolBar.Form = Me
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    End Sub

    Public Overridable ReadOnly Property TBName() As String
        Get
            Return MyBase.Name
        End Get
    End Property

    ''' <summary>Places the controls (moToolBar.SetPos) and names the allowed modes (moToolBar.Allow).</summary>
    Public Overridable Sub InitTBControls()
    End Sub

    ''' <summary>Follows the main window's menu: disabled while the main window is busy.</summary>
    Public Overridable Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
        For Each oCtrl As System.Windows.Forms.Control In Me.Controls
            oCtrl.Enabled = bEnabled
        Next
    End Sub

    Public Overridable Sub ResizeTB()
    End Sub

    ''' <summary>A control without a place in the current layout is hidden and skipped.</summary>
    Public Overridable Sub HideControl(ByVal oCtrl As System.Windows.Forms.Control, ByRef bSkip As Boolean)
        oCtrl.Visible = False
        bSkip = True
    End Sub

    Public Overridable Sub ModeChange(ByVal nMode As enuMode)
    End Sub

    ''' <summary>The "Name:" label shown before a list in the icon-and-text layout.</summary>
    Protected Sub SetDescriptionLabel(ByVal oLabel As System.Windows.Forms.Label)
        mlblDescription = oLabel
    End Sub

    Friend ReadOnly Property DescriptionLabel() As System.Windows.Forms.Label
        Get
            Return mlblDescription
        End Get
    End Property

    ''' <summary>Draws oColor of the button's image as transparent.</summary>
    Protected Sub MakeTransparent(ByVal oButton As System.Windows.Forms.ButtonBase, ByVal oColor As System.Drawing.Color)
        Dim oBmp As System.Drawing.Bitmap

        If oButton.Image Is Nothing Then Exit Sub
        oBmp = New System.Drawing.Bitmap(oButton.Image)
        oBmp.MakeTransparent(oColor)
        oButton.Image = oBmp
    End Sub

    ''' <summary>Gives the focus back to the main window, so that keys go to the charts.</summary>
    Public Sub HideFocus()
        Dim oMDI As System.Windows.Forms.Control = Nothing

        Me.ActiveControl = Nothing
        If goOTCallBack IsNot Nothing Then
            oMDI = System.Windows.Forms.Control.FromHandle(New IntPtr(goOTCallBack.MDIWindowHandle))
        End If
        If oMDI IsNot Nothing Then oMDI.Focus()
    End Sub

End Class
