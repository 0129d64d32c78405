Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

''' <summary>Whether a file is a .NET assembly, and whether (and in which version) it stands in the global assembly cache.</summary>
Public Module modAssemblyInfo

    ''' <summary>True when sPath is a .NET assembly (it has an assembly manifest).</summary>
    Public Function IsValidTypeLibNET(ByVal sPath As String) As Boolean
        Try
            AssemblyName.GetAssemblyName(sPath)
            Return True
        Catch ex As BadImageFormatException
            Return False
        Catch ex As FileLoadException
            Return False
        End Try
    End Function

    ''' <summary>The folders of the global assembly cache: Windows' (under the Windows folder) and Mono's (beside its class library).</summary>
    Private Function GetGACRoots() As List(Of String)
        Dim oRoots As New List(Of String)
        Dim sWin As String = gsWinDir
        If Len(sWin) = 0 Then sWin = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        If Len(sWin) > 0 Then
            For Each sSub As String In New String() {"assembly\GAC_MSIL", "assembly\GAC_32", "assembly\GAC", "Microsoft.NET\assembly\GAC_MSIL", "Microsoft.NET\assembly\GAC_32"}
                oRoots.Add(Path.Combine(sWin, sSub))
            Next
        End If
        ' Mono: <prefix>/lib/mono/4.5/mscorlib.dll -> <prefix>/lib/mono/gac
        Dim sLib As String = Path.GetDirectoryName(GetType(Object).Assembly.Location)
        oRoots.Add(Path.Combine(Path.GetDirectoryName(sLib), "gac"))
        Return oRoots
    End Function

    ''' <summary>
    ''' True when the assembly file sFileKey stands in the global assembly cache; sVersion then holds
    ''' the highest version found there.
    ''' </summary>
    Public Function IsAssemblyInGAC(ByVal sFileKey As String, ByRef sVersion As String) As Boolean
        Dim sName As String = Path.GetFileNameWithoutExtension(sFileKey)
        Dim oFound As Version = Nothing
        For Each sRoot As String In GetGACRoots()
            Dim sDir As String = Path.Combine(sRoot, sName)
            If Not Directory.Exists(sDir) Then Continue For
            ' Each version folder is named version_culture_token or version__token.
            For Each sVerDir As String In Directory.GetDirectories(sDir)
                If Not File.Exists(Path.Combine(sVerDir, Path.GetFileName(sFileKey))) Then Continue For
                Dim sVer As String = Path.GetFileName(sVerDir)
                If sVer.StartsWith("v4.0_") Then sVer = Mid(sVer, 6)
                If InStr(sVer, "_") > 0 Then sVer = Left(sVer, InStr(sVer, "_") - 1)
                Dim oVer As Version = Nothing
                If Version.TryParse(sVer, oVer) AndAlso (oFound Is Nothing OrElse oVer > oFound) Then oFound = oVer
            Next
        Next
        If oFound Is Nothing Then Return False
        sVersion = oFound.ToString()
        Return True
    End Function

End Module
