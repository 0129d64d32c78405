Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modAppUtils

''' <summary>Help > Quick Start: the quick-start guide shipped in the program's folder.</summary>
Public Class CQuickStart

    ''' <summary>
    ''' The leading backslash separates the folder AppPath() returns from the file name.
    ''' </summary>
    Private Const QUICKSTART_FILE As String = "\QuickStart.pdf"

    Public Shared Sub DisplayQuickStart()
        Dim sPath As String = AppPath() & QUICKSTART_FILE
        ' ShellExecute's result is discarded below, so a missing guide is reported here with the
        ' full path that was tried.
        If Not System.IO.File.Exists(sPath) Then
            MsgBox(TL("The quick-start guide %1 is not installed.", sPath), MsgBoxStyle.Information)
            Exit Sub
        End If
        ' The "open" verb hands the PDF to the viewer the system associates with it, with no
        ' arguments and no working folder.
        Call ShellExecute(0, "open", sPath, vbNullString, vbNullString, conSwNormal)
    End Sub

End Class
