Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>Reading and writing a script file as text (OTVBA2008's CFile is Friend there).</summary>
Friend Class CFile

    Friend Shared Function Load(ByVal sPath As String) As String
        If Not File.Exists(sPath) Then Return ""
        Return File.ReadAllText(sPath)
    End Function

    Friend Shared Sub Save(ByVal sPath As String, ByVal sText As String)
        Dim sFolder As String = Path.GetDirectoryName(sPath)
        If Not String.IsNullOrEmpty(sFolder) AndAlso Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
        File.WriteAllText(sPath, If(sText, ""))
    End Sub

End Class
