Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' One entry of the flowchart editor's block palette. Its Tag holds the block's ProgID; it shows
''' that block's name and hands its mouse events to the editor (drag from the palette).
''' </summary>
Public Class ctlBlockLabel
    Inherits AlbeTix.ctlBase

    Public Shadows Event MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Shadows Event MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Shadows Event MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

    Private msCaption As String

    Public Sub New()
        Me.BorderStyle = BorderStyle.FixedSingle
        Me.BackColor = SystemColors.Window
        Me.Visible = False
    End Sub

    ''' <summary>Takes the place and size of the placeholder label, inside the same container.</summary>
    Public Shadows Sub SetControlSize(ByVal lblPlaceHolder As Control)
        MyBase.SetControlSize(lblPlaceHolder)
        If lblPlaceHolder.Parent IsNot Nothing AndAlso Me.Parent IsNot lblPlaceHolder.Parent Then lblPlaceHolder.Parent.Controls.Add(Me)
        lblPlaceHolder.Visible = False
    End Sub

    Private ReadOnly Property Caption() As String
        Get
            If msCaption Is Nothing AndAlso TypeOf Me.Tag Is String Then
                Try
                    msCaption = CVotingEngineLib.CreateStrategyBlock(CStr(Me.Tag)).Name
                Catch ex As TypeLoadException
                    msCaption = CStr(Me.Tag)
                End Try
            End If
            Return If(msCaption, "")
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        TextRenderer.DrawText(e.Graphics, Caption, Me.Font, Me.ClientRectangle, If(Me.Enabled, Me.ForeColor, SystemColors.GrayText), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        RaiseEvent MouseDown(Me, e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        RaiseEvent MouseMove(Me, e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        RaiseEvent MouseUp(Me, e)
    End Sub

End Class
