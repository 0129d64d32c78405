Imports Xunit
Imports OTWeb2008

''' <summary>
''' The web client against the stand-in web service (stubs/OTWebServer) on this machine, at the
''' address of OTWeb2008's setting.
''' </summary>
Public Class CWebCommTests

    ''' <summary>
    ''' Starts the server executable with a listening address and the state file's path. The 1.5 s
    ''' sleep gives it time to start before the first request.
    ''' </summary>
    Private Shared Function StartServer(ByVal sState As String) As Process
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test's base directory, one parent at a time, to the first folder that
        ' contains stubs. The executable's path is built from that folder.
        Do Until IO.Directory.Exists(IO.Path.Combine(sDir, "stubs"))
            sDir = IO.Path.GetDirectoryName(sDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Dim sExe As String = IO.Path.Combine(sDir, "stubs", "OTWebServer", "bin", "Debug", "OTWebServer.exe")
        Dim oServer As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ http://localhost:8731/ """ & sState & """") With {.UseShellExecute = False})
        Threading.Thread.Sleep(1500)
        Return oServer
    End Function

    <Fact>
    Public Sub AnswersFromServerStateAndRefusesSubscription()
        Dim sState As String = IO.Path.GetTempFileName()
        ' The state file holds one customer, number 7, with one CD key and one registered item.
        ' The assertions below expect exactly these values back.
        IO.File.WriteAllText(sState, "<OTWebServer><Customer Number=""7"" ID=""u"" Password=""p"" Name=""Ann""><CDKey>K1</CDKey><RegItem>12</RegItem></Customer></OTWebServer>")
        Dim oServer As Process = StartServer(sState)
        Try
            Dim oWeb As New CWebComm, nCustNum As Integer, sName As String = Nothing, asKeys() As String = Nothing, nNumKeys As Integer, anCodes() As Integer = Nothing
            Assert.True(oWeb.GetCustInfo("u", "p", nCustNum, sName, asKeys, nNumKeys))
            Assert.Equal(7, nCustNum)
            Assert.Equal("Ann", sName)
            Assert.Equal({"K1"}, asKeys)
            Assert.Equal(1, oWeb.GetRegList("u", "p", anCodes))
            ' A wrong password makes GetCustInfo return False.
            Assert.False(oWeb.GetCustInfo("u", "wrong", nCustNum, sName, asKeys, nNumKeys))
            ' The subscription check is refused even for the customer's own key and password.
            Assert.False(oWeb.DoSubscriptionCheck("u", "p", "K1"))
            Assert.True(oWeb.SetTradeType(7, True))
            oWeb.Dispose()
        Finally
            ' Finally ends the server process whatever the outcome and removes the temporary state
            ' file.
            oServer.Kill()
            IO.File.Delete(sState)
        End Try
    End Sub

End Class
