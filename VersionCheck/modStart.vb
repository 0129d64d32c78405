Option Strict Off
Option Explicit On

''' <summary>The checker's start: its window, which runs the check.</summary>
Public Module modStart

    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New frmMain)
    End Sub

End Module
