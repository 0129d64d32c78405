Imports Xunit
Imports OTFOLIOfn2008

Public Class CFOLIOfnTests

    ''' <summary>
    ''' The state file holds one tab-separated record per line: user "demo" with password "pw",
    ''' folios 1 and 2 of account A1, and holdings AAA and BBB in folio 1 and CCC in folio 2. sURL
    ''' comes back ByRef with the random port, 20000 to 39999.
    ''' </summary>
    Private Shared Function StartSite(ByRef sURL As String) As Net.HttpListener
        Dim sState As String = IO.Path.GetTempFileName()
        Dim nPort As Integer = New Random().Next(20000, 40000)
        IO.File.WriteAllLines(sState, New String() {"U" & vbTab & "demo" & vbTab & "pw",
            "F" & vbTab & "A1" & vbTab & "1" & vbTab & "Growth", "F" & vbTab & "A1" & vbTab & "2" & vbTab & "Income",
            "H" & vbTab & "A1" & vbTab & "1" & vbTab & "AAA" & vbTab & "Soci" & ChrW(233) & "t" & ChrW(233) & " Aaa" & vbTab & "1" & vbTab & "40" & vbTab & "2008-01-02",
            "H" & vbTab & "A1" & vbTab & "1" & vbTab & "BBB" & vbTab & "Bbb Inc" & vbTab & "0" & vbTab & "35" & vbTab & "2008-01-02",
            "H" & vbTab & "A1" & vbTab & "2" & vbTab & "CCC" & vbTab & "Ccc Inc" & vbTab & "0" & vbTab & "20" & vbTab & "2008-01-02"})
        sURL = "http://localhost:" & nPort & "/folio/"
        Return FolioServer.modFolioServer.Start(sURL, sState)
    End Function

    <Fact>
    Public Sub AllocationOfFoliosReadFromTheSiteAndSavedBack()
        Dim sURL As String = ""
        Dim oSite As Net.HttpListener = StartSite(sURL)
        Try
            Dim oFolio As New CFOLIOfn(sURL, 5, 3)
            ' A wrong password makes Load give False.
            Assert.False(New CFOLIOfn(sURL, 5, 3).Load("demo", "wrong"))
            Assert.True(oFolio.Load("demo", "pw"))
            ' 95 = 40 + 35 + 20, summed over both folios of A1.
            Assert.Equal(95.0!, oFolio.PercentageAllocated("A1"))
            Assert.Equal(2, oFolio.ActiveSecurities("A1", "1"))
            ' "aaa " still matches AAA, although lower case and padded. Folio 2 holds only CCC.
            Assert.True(oFolio.HoldingExists("A1", "1", "aaa "))
            Assert.False(oFolio.HoldingExists("A1", "2", "AAA"))

            ' Buying ddd at 5 raises A1 from 95 to 100 once SaveFolio sends it and a new object
            ' loads it again.
            oFolio.AddFolioHolding("A1", "1", "ddd", "Ddd Inc", CFOLIOfn.enuFolioActions.enuBuy, 5, #1/3/2008#)
            Assert.True(oFolio.SaveFolio("A1", "1"))
            Dim oReloaded As New CFOLIOfn(sURL, 5, 3)
            Assert.True(oReloaded.Load("demo", "pw"))
            Assert.Equal(100.0!, oReloaded.PercentageAllocated("A1"))
            ' Folio 1 now holds AAA, BBB and DDD.
            Assert.True(oReloaded.ActiveSecurities("A1", "1") >= oReloaded.FolioSymbolLimit)
            ' A name with letters beyond ASCII comes back as the site keeps it.
            Assert.Equal("Soci" & ChrW(233) & "t" & ChrW(233) & " Aaa", CStr(oReloaded.Holdings.Select("Symbol = 'AAA'")(0)("Name")))
        Finally
            ' Stopping in Finally frees the listener's port even when an assertion fails.
            oSite.Stop()
        End Try
    End Sub

End Class
