Option Strict Off
Option Explicit On

''' <summary>An item of a list or combo box: the caption it shows and the value it stands for.</summary>
<System.Runtime.InteropServices.Guid("FE98C130-836A-41D3-8CFF-46E73B6F57C5")> _
Public Class ListItem
    Public oData As Object
    Public sCaption As String

    Public Sub New(ByVal oData As Object, ByVal sCaption As String)
        Me.oData = oData
        Me.sCaption = sCaption
    End Sub

    Public Overrides Function ToString() As String
        Return sCaption
    End Function
End Class
