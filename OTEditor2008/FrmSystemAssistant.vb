Imports System.Windows.Forms

''' <summary>
''' The assistant a strategy block opens on a right-click: it guides the user through the block's
''' systems and lets their parameters be handed to a Strategy Wizard experiment (delAddParam).
''' </summary>
Public Class FrmSystemAssistant
    Inherits System.Windows.Forms.Form

    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter
    Private msUniqueID As String
    Private masContext() As String
    Private mbFlag As Boolean
    Private mnSystemClass As enuSystemClass

    Public Sub New(ByVal sTitle As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal sUniqueID As String, _
                   Optional ByVal sContext1 As String = "", Optional ByVal sContext2 As String = "", Optional ByVal sContext3 As String = "", _
                   Optional ByVal sContext4 As String = "", Optional ByVal bFlag As Boolean = False, Optional ByVal nSystemClass As enuSystemClass = CType(0, enuSystemClass))
        Me.Text = sTitle
        mdelAddParam = delAddParam
        msUniqueID = sUniqueID
        masContext = New String() {sContext1, sContext2, sContext3, sContext4}
        mbFlag = bFlag
        mnSystemClass = nSystemClass
    End Sub

    ''' <summary>Shows the block the assistant was opened for, with its context, and a Close button.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim lblBlock As New Label
        lblBlock.Dock = DockStyle.Fill
        lblBlock.Padding = New Padding(8)
        lblBlock.Text = msUniqueID & vbCrLf & String.Join(vbCrLf, Array.FindAll(masContext, Function(s) Not String.IsNullOrEmpty(s)))
        Dim cmdClose As New Button
        cmdClose.Text = "Close"
        cmdClose.Dock = DockStyle.Bottom
        cmdClose.DialogResult = DialogResult.Cancel
        Me.Controls.Add(lblBlock)
        Me.Controls.Add(cmdClose)
        Me.CancelButton = cmdClose
        Me.StartPosition = FormStartPosition.CenterParent
        MyBase.OnLoad(e)
    End Sub

End Class
