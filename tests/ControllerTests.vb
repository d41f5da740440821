Imports ElriLio.DNN.Modules.StockTicker.Business

' StockTickerController through DataProvider.Instance(), as the module calls it.
Public Class ControllerTests

    ''' <summary>
    ''' A userId of -1 (Null.NullInteger) makes a shared entry. Any other value makes a personal
    ''' entry for that user.
    ''' </summary>
    Private Shared Function Entry(ByVal moduleId As Integer, ByVal symbol As String, ByVal sortOrder As Integer, ByVal userId As Integer) As StockTickerInfo
        Dim info As New StockTickerInfo(0, moduleId, 0, symbol, sortOrder, New DateTime(2026, 1, 2), "")
        info.UserId = userId
        Return info
    End Function

    Private Shared Function Symbols(ByVal list As ArrayList) As String
        Return String.Join(",", list.Cast(Of StockTickerInfo).Select(Function(i) i.StockSymbol))
    End Function

    <Fact>
    Public Sub EveryMemberReadsAndWritesThroughTheProvider()
        ' The provider reads DataDirectory on every command, so a fresh temp folder gives this run
        ' an empty database.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "stockticker-" & Guid.NewGuid().ToString("N"))
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        Dim ctl As New StockTickerController
        Dim msft As Integer = ctl.Add(Entry(71, "MSFT", 2, -1))
        Dim ibm As Integer = ctl.Add(Entry(71, "IBM", 1, -1))
        Dim ann As Integer = ctl.Add(Entry(71, "ANN", 0, 5))
        ctl.Add(Entry(71, "BOB", 0, 6))
        ctl.Add(Entry(72, "OTHER", 0, -1))

        ' ItemIds ascend in insertion order: MSFT first, then IBM, then ANN.
        Assert.True(ibm > msft And ann > ibm)
        ' IBM (sort 1) comes before MSFT (sort 2). ANN and BOB are personal and OTHER belongs to
        ' module 72, so all three are left out.
        Assert.Equal("IBM,MSFT", Symbols(ctl.ListByModules(71, 0)))
        Assert.Equal("ANN", Symbols(ctl.ListByModulesForUser(71, 0, 5)))
        ' List ignores module, user and sort order and follows ItemId alone.
        Assert.Equal("MSFT,IBM,ANN,BOB,OTHER", Symbols(ctl.List()))
        Assert.Empty(ctl.ListByModules(71, 1))

        Dim got As StockTickerInfo = ctl.Get(ann, 71)
        Assert.Equal("ANN", got.StockSymbol)
        Assert.Equal(5, got.UserId)
        Assert.Equal(New DateTime(2026, 1, 2), got.LastUpdated)
        ' ANN belongs to module 71, so asking for it under module 72 finds no row.
        Assert.Null(ctl.Get(ann, 72))
        Assert.Equal(-1, ctl.Get(msft, 71).UserId)

        got.StockSymbol = "AAPL"
        got.SortOrder = 3
        ' Clearing the user to -1 moves ANN into the shared list. With sort 3 it lands last, and
        ' user 5's own list becomes empty.
        got.UserId = -1
        ctl.Update(got)
        Assert.Equal("IBM,MSFT,AAPL", Symbols(ctl.ListByModules(71, 0)))
        Assert.Empty(ctl.ListByModulesForUser(71, 0, 5))

        ctl.Delete(msft)
        Assert.Null(ctl.Get(msft, 71))
        Assert.Equal("IBM,AAPL", Symbols(ctl.ListByModules(71, 0)))
    End Sub

End Class
