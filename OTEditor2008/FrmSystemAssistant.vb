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

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Throw New NotImplementedException()
    End Sub

End Class
