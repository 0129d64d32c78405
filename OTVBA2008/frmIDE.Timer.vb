' Adds a Windows Forms timer field to this part of the form.
#Region " Imports "

Imports System.Drawing.Text
Imports System.Threading

#End Region

Partial Public Class frmIDE
    Inherits AlbeTix.frmBase

#Region " Member Variables "

    ''' <summary>
    ''' WithEvents lets methods use Handles to bind to its Tick event.
    ''' </summary>
    Private WithEvents Timer1 As System.Windows.Forms.Timer

#End Region

End Class
