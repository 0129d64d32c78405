Option Explicit On
Option Strict On

Imports System.Windows.Forms

''' <summary>
''' Implements a TreeView for ComboBoxTree (used as the dropdown tree with its combo)
''' </summary>
Friend Class ComboBoxTree_TreeView

	''' <summary>
	''' Treating Enter and Escape as input keys lets the tree's KeyPress handler receive them.
	''' </summary>
	Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
		If keyData = Keys.Escape Or keyData = Keys.Enter Then Return True
		Return MyBase.IsInputKey(keyData)
	End Function
End Class
