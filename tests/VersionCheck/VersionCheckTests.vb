Imports Xunit
Imports VersionCheck

''' <summary>The install checker's file checks: .NET assembly or not, and the global assembly cache.</summary>
Public Class VersionCheckTests

    <Fact>
    Public Sub AssemblyIsRecognisedAndTextFileIsNot()
        Dim sText As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(sText, "not an assembly")
        Assert.False(modAssemblyInfo.IsValidTypeLibNET(sText))
        Assert.True(modAssemblyInfo.IsValidTypeLibNET(GetType(VersionCheckTests).Assembly.Location))
    End Sub

    <Fact>
    Public Sub FrameworkAssemblyIsFoundInTheCacheWithItsVersion()
        Dim sVersion As String = ""
        Assert.True(modAssemblyInfo.IsAssemblyInGAC("System.dll", sVersion))
        Assert.StartsWith("4.", sVersion)
        Assert.False(modAssemblyInfo.IsAssemblyInGAC("NoSuchAssembly12345.dll", sVersion))
    End Sub

End Class
