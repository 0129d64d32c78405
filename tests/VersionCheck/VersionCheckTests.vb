Imports Xunit
Imports VersionCheck

''' <summary>The install checker's file checks: .NET assembly or not, and the global assembly cache.</summary>
Public Class VersionCheckTests

    <Fact>
    Public Sub AssemblyIsRecognisedAndTextFileIsNot()
        ' A temporary text file with arbitrary content is rejected, while the test assembly's own
        ' file is accepted.
        Dim sText As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(sText, "not an assembly")
        Assert.False(modAssemblyInfo.IsValidTypeLibNET(sText))
        Assert.True(modAssemblyInfo.IsValidTypeLibNET(GetType(VersionCheckTests).Assembly.Location))
    End Sub

    <Fact>
    Public Sub FrameworkAssemblyIsFoundInTheCacheWithItsVersion()
        Dim sVersion As String = ""
        ' The version found for System.dll is written back into sVersion, and the test expects it
        ' to start with "4.".
        Assert.True(modAssemblyInfo.IsAssemblyInGAC("System.dll", sVersion))
        Assert.StartsWith("4.", sVersion)
        ' An unknown name returns False; sVersion is reused from the previous check.
        Assert.False(modAssemblyInfo.IsAssemblyInGAC("NoSuchAssembly12345.dll", sVersion))
    End Sub

    ''' <summary>A null text value copied into a narrower text field becomes the blank that stands for empty.</summary>
    <Fact>
    Public Sub NullTextIsCopiedIntoANarrowerField()
        ' The database gets a random name in the temp folder so repeated runs do not collide.
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(IO.Path.Combine(IO.Path.GetTempPath(), "copy" & Guid.NewGuid().ToString("N") & ".mdb"), ";LANGID=0x0409;CP=1252;COUNTRY=0")
        oDB.Execute("CREATE TABLE [Src] ([Name] TEXT(100))")
        oDB.Execute("CREATE TABLE [Dst] ([Name] TEXT(50))")
        oDB.Execute("INSERT INTO [Src] ([Name]) VALUES (NULL)")
        Dim rsDst As dao.Recordset = oDB.OpenRecordset("Dst")
        rsDst.AddNew()
        ' The Src recordset is opened on its only row, the NULL one, and that value is copied into
        ' the new Dst row before Update saves it.
        OTUtility2008.modDBUtils.DAOCopyField(rsDst, oDB.OpenRecordset("Src"), "Name", "Name")
        rsDst.Update()
        ' The stored value is a single space, not NULL.
        Assert.Equal(" ", oDB.OpenRecordset("SELECT [Name] FROM [Dst]").Fields("Name").Value)
        oDB.Close()
    End Sub

End Class
