Imports Xunit
Imports OTBrokerageUtility2008

Public Class OrderNumberTests

    ''' <summary>
    ''' Each number takes the LastNums counter and moves it on by one.
    ''' </summary>
    <Fact>
    Public Sub OrderNumbersFollowTheLastNumsCounter()
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "brk" & Guid.NewGuid().ToString("N") & ".otd")
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(sFile, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        Try
            oDB.Execute("CREATE TABLE [LastNums] ([OrderNumber] LONG)")
            ' The counter starts at 41.
            oDB.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (41)")
            Dim oData As New COrderData("Paper", oDB)

            ' The number is the counter, then the date as month, day and year without leading
            ' zeros (7, 3, 2026 give 732026), then the route.
            Assert.Equal("41-732026-R", oData.CreateOrderNumber("R", #7/3/2026#))
            ' The second call gets 42, so the first call moved the stored counter on by one.
            Assert.Equal("42-732026-R", oData.CreateOrderNumber("R", #7/3/2026#))
        Finally
            oDB.Close()
            IO.File.Delete(sFile)
        End Try
    End Sub

End Class
