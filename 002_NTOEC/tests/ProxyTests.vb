''' <summary>
''' Collects the lines the event stand-in writes, so a test can wait for each event.
''' </summary>
Public Class LineWriter
    Inherits IO.TextWriter

    ''' <summary>
    ''' Lines is both the buffer of received event lines and the monitor that WriteLine, WaitFor and
    ''' Has lock on, so a waiter sleeps and wakes on the same object the writer pulses.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)

    Public Overrides ReadOnly Property Encoding As Text.Encoding
        Get
            Return Text.Encoding.UTF8
        End Get
    End Property

    ''' <summary>
    ''' NTOECEventClass.Write hands each event over as one finished string, so each event becomes
    ''' exactly one entry in Lines.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal value As String)
        SyncLock Lines
            Lines.Add(value)
            ' PulseAll rather than Pulse wakes every blocked WaitFor, and each one rechecks the
            ' list for its own prefix.
            Threading.Monitor.PulseAll(Lines)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns and removes the oldest line that starts with prefix, so repeated calls with one
    ''' prefix take events in arrival order. For example, the three OnOrderStatusUpdate waits in
    ''' MarketOrderFillsAndMovesThePosition get the first, second and third such line.
    ''' </summary>
    Public Function WaitFor(ByVal prefix As String) As String
        ' The deadline is fixed once on entry, so wake-ups for other prefixes don't extend the
        ' 10-second limit.
        Dim until = Date.UtcNow.AddSeconds(10)
        SyncLock Lines
            Do
                Dim found = Lines.FirstOrDefault(Function(l) l.StartsWith(prefix))
                If found IsNot Nothing Then
                    Lines.Remove(found)
                    Return found
                End If
                ' Monitor.Wait releases the lock while waiting and returns False on timeout.
                ' Either a passed deadline or a timed-out wait fails the test, and the message
                ' lists the lines still unclaimed.
                Assert.True(until > Date.UtcNow AndAlso Threading.Monitor.Wait(Lines, until - Date.UtcNow), "no " & prefix & " in " & String.Join(" | ", Lines))
            Loop
        End SyncLock
    End Function

    ''' <summary>
    ''' Has never waits for a line to appear. It only gives events 300 ms to arrive, so a False
    ''' result shows that nothing matching came within that window, and it leaves Lines unchanged.
    ''' </summary>
    Public Function Has(ByVal prefix As String) As Boolean
        Threading.Thread.Sleep(300)
        SyncLock Lines
            Return Lines.Any(Function(l) l.StartsWith(prefix))
        End SyncLock
    End Function
End Class

Public Class ProxyTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new ProxyTests for each test, so every test gets its own server, writer and
    ''' proxy, and reaches the server through server.Port.
    ''' </summary>
    Private ReadOnly server As New TORLAFEN.Server.TORLAFENServer("market.json", 0)
    Private ReadOnly events As New LineWriter()
    Private ReadOnly proxy As New TORLAFENClientProxy()

    ''' <summary>
    ''' Writer is set before Init, so the OnError that Init raises (checked in
    ''' InitReportsDirectConnect) is caught in events.
    ''' </summary>
    Public Sub New()
        server.Start()
        NTOECEventClass.Writer = events
        proxy.Init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proxy.DisconnectServer()
        server.Dispose()
    End Sub

    ''' <summary>
    ''' Waits for exactly "OnStatusUpdate 1", so any later WaitFor("OnStatusUpdate") in the test
    ''' sees only status lines that come after the connection.
    ''' </summary>
    Private Sub Connect()
        proxy.ConnectServer("trader", "secret", "127.0.0.1", server.Port)
        Assert.Equal("OnStatusUpdate 1", events.WaitFor("OnStatusUpdate"))
    End Sub

    <Fact>
    Public Sub InitReportsDirectConnect()
        Assert.Equal("OnError 0 ""Direct connect to TORLAFEN""", events.WaitFor("OnError"))
    End Sub

    <Fact>
    Public Sub ConnectThenDisconnect()
        Connect()
        proxy.DisconnectServer()
        Assert.Equal("OnStatusUpdate 3", events.WaitFor("OnStatusUpdate"))
    End Sub

    <Fact>
    Public Sub WrongPasswordAndClosedPortAreReported()
        proxy.ConnectServer("trader", "wrong", "127.0.0.1", server.Port)
        Assert.Equal("OnStatusUpdate 2", events.WaitFor("OnStatusUpdate"))
        Assert.Equal("OnError 6 ""Login failed""", events.WaitFor("OnError 6"))
        ' The port is kept before Dispose, so the second connect targets a port where the server
        ' no longer listens and must give OnError 5.
        Dim port = server.Port
        server.Dispose()
        Threading.Thread.Sleep(100)
        proxy.ConnectServer("trader", "secret", "127.0.0.1", port)
        Assert.StartsWith("OnError 5 ""Connection refused", events.WaitFor("OnError 5"))
    End Sub

    <Fact>
    Public Sub LookupSymbolGivesRootYearAndMonth()
        Connect()
        ' root starts as "x" to show the call overwrites it. After the failed "NOPE" lookup it
        ' still holds "CL", so a miss leaves the ByRef values as they were.
        Dim root As String = "x"
        Dim year, month As Integer
        Assert.True(proxy.LookupSymbol("CLF7", root, year, month))
        Assert.Equal(("CL", 2027, 1), (root, year, month))
        Assert.False(proxy.LookupSymbol("NOPE", root, year, month))
        Assert.Equal("CL", root)
    End Sub

    <Fact>
    Public Sub AccountListAndInfoTable()
        Connect()
        Dim list As Object = Nothing
        proxy.GetAccountList(list)
        Assert.Equal(New Object() {"ACC1", "ACC2"}, list)
        Dim info As Object = Nothing
        proxy.GetAccountInfo(info)
        ' info is a two-dimensional array that Format prints row by row. Each row is a label
        ' followed by a value and a number for each account, in the same order as the account
        ' list.
        Assert.Equal("[""Account"" ""ACC1"" 68 ""ACC2"" 68] [""Balance"" 10000 132 25250 132] [""Settle PnL"" 500 132 -250 132]", NTOECEventClass.Format(info))
    End Sub

    <Fact>
    Public Sub MarketOrderFillsAndMovesThePosition()
        Connect()
        ' With an empty account the fill is reported on ACC1. The returned ID may be the temporary
        ' -1 or the final 1, which OnOrderIDAssigned maps from -1 to 1.
        Dim id = proxy.SubmitOrder("", "ESZ6", 0, 0, 0, 2, 0)
        Assert.Equal("OnOrderIDAssigned -1 1", events.WaitFor("OnOrderIDAssigned"))
        Assert.Contains(id, {-1, 1})
        ' One order, three updates in order: sent with 0 filled, then 2 filled at 6000.25, then
        ' the state moving from 0 to 1.
        Assert.Equal("OnOrderStatusUpdate 1 ""ACC1"" ""ESZ6"" 0 0 2 0 0 0 0 0", events.WaitFor("OnOrderStatusUpdate"))
        Assert.Equal("OnOrderStatusUpdate 1 ""ACC1"" ""ESZ6"" 0 0 2 0 0 0 2 6000.25", events.WaitFor("OnOrderStatusUpdate"))
        Assert.Equal("OnOrderStatusUpdate 1 ""ACC1"" ""ESZ6"" 0 0 2 0 0 1 2 6000.25", events.WaitFor("OnOrderStatusUpdate"))
        Assert.Equal("OnPositionStatusUpdate ""ACC1"" ""ESZ6"" 6000.25 2", events.WaitFor("OnPositionStatusUpdate"))
    End Sub

    <Fact>
    Public Sub LimitOrderIsCancelledAndAllOrdersAreListed()
        Connect()
        proxy.SubmitOrder("ACC2", "ESZ6", 0, 1, 5990, 1, 1)
        Assert.Equal("OnOrderStatusUpdate 1 ""ACC2"" ""ESZ6"" 0 1 1 5990 1 0 0 0", events.WaitFor("OnOrderStatusUpdate"))
        ' Cancelling the unknown ID 99 must raise no OnOrderStatusUpdate, otherwise the next
        ' WaitFor would take that line instead of order 1's cancel.
        proxy.CancelOrder(99)
        proxy.CancelOrder(1)
        Assert.Equal("OnOrderStatusUpdate 1 ""ACC2"" ""ESZ6"" 0 1 1 5990 1 3 0 0", events.WaitFor("OnOrderStatusUpdate"))
        proxy.SubmitOrder("ACC1", "CLF7", 1, 0, 0, 1, 0)
        events.WaitFor("OnPositionStatusUpdate ""ACC1"" ""CLF7"" 71.2 -1")
        ' Clearing leaves only what GetAllOrders reports. The lines are sorted because the order
        ' in which the two orders arrive is not fixed.
        events.Lines.Clear()
        proxy.GetAllOrders()
        Assert.Equal({"OnOrderStatusUpdate 1 ""ACC2"" ""ESZ6"" 0 1 1 5990 1 3 0 0", "OnOrderStatusUpdate 2 ""ACC1"" ""CLF7"" 1 0 1 0 0 1 1 71.2"}, events.Lines.OrderBy(Function(l) l))
    End Sub

    <Theory>
    <InlineData("ACC1", "ESZ6", 7, 0, "Order Side Error|Order Parts Missing Error")>
    <InlineData("ACC1", "ESZ6", 0, 9, "Order Mod Error|Order Parts Missing Error")>
    <InlineData("ACC9", "ESZ6", 0, 0, "Order Parts Missing Error")>
    <InlineData("ACC1", "NOPE", 0, 0, "")>
    Public Sub OrderWithBadPartsIsNotSent(ByVal account As String, ByVal symbol As String, ByVal side As Integer, ByVal ordermod As Integer, ByVal errors As String)
        Connect()
        events.Lines.Clear()
        ' A rejected order returns 0. Each error message arrives as its own OnError 100 in the
        ' listed order, and "NOPE" is rejected with no event at all.
        Assert.Equal(0, proxy.SubmitOrder(account, symbol, side, ordermod, 0, 1, 0))
        For Each message In errors.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("OnError 100 """ & message & """", events.WaitFor("OnError"))
        Next
        ' Checks that nothing beyond the expected errors was raised, neither an order event nor
        ' another error.
        Assert.False(events.Has("OnOrder") OrElse events.Has("OnError"))
    End Sub

    <Fact>
    Public Sub SubscribedContractStreamsUntilUnsubscribed()
        Connect()
        proxy.SubscribeContract("ESZ6")
        Assert.Equal("OnSpecUpdate ""ESZ6"" 50 12 2026 50 0.25 ""1"" ""E-mini S&P 500""", events.WaitFor("OnSpecUpdate"))
        Assert.StartsWith("OnPriceUpdate ""ESZ6"" 6000.25 8 6000 12 46359.5556", events.WaitFor("OnPriceUpdate"))
        ' A market sell of 3 fills at the 6000 bid, which shows up in both the stream line and the
        ' next price update.
        proxy.SubmitOrder("ACC1", "ESZ6", 1, 0, 0, 3, 0)
        Assert.EndsWith(" 6000 3 0", events.WaitFor("OnStreamUpdate ""ESZ6"""))
        Assert.Contains(" 6000 3 ", events.WaitFor("OnPriceUpdate"))
        proxy.UnsubscribeContract("ESZ6")
        proxy.SubscribeDepth("ESZ6")
        events.WaitFor("OnDepthUpdate")
        proxy.SubmitOrder("ACC1", "ESZ6", 1, 0, 0, 1, 0)
        ' Position -4 is the earlier -3 plus this sell of 1. Waiting for it makes sure the order
        ' was handled before checking that no stream or price update followed UnsubscribeContract.
        events.WaitFor("OnPositionStatusUpdate ""ACC1"" ""ESZ6"" 6000 -4")
        Assert.False(events.Has("OnStreamUpdate") OrElse events.Has("OnPriceUpdate"))
    End Sub

    <Fact>
    Public Sub DepthGivesTheBook()
        Connect()
        proxy.SubscribeDepth("ESZ6")
        ' The ask prices and sizes come first, then the bid prices and sizes.
        Assert.Equal("OnDepthUpdate ""ESZ6"" [6000.25 6000.5] [8 25] [6000 5999.75 5999.5] [12 30 45]", events.WaitFor("OnDepthUpdate"))
        proxy.UnsubscribeDepth("ESZ6")
        proxy.SubscribeDepth("CLF7")
        Assert.Equal("OnDepthUpdate ""CLF7"" [71.23 71.25] [4 9] [71.2] [5]", events.WaitFor("OnDepthUpdate"))
        Assert.False(events.Has("OnDepthUpdate"))
    End Sub

    <Fact>
    Public Sub RequestDataGivesDailyMinuteAndTickData()
        Connect()
        ' The date as an OLE Automation date, 46357, which is the first Time in the daily reply.
        Dim day = New Date(2026, 12, 1).ToOADate()
        proxy.RequestData("ESZ6", 0, day)
        Assert.Equal("OnDailyDataUpdate ""ESZ6"" [46357 46358 46359] [5990 5998 6000.25] [5995.5 6001.25 6000.25] [5990 5998 6000.25] [5995.5 6001.25 6000.25] [14 7 7] [0 0 0] 3", events.WaitFor("OnDailyDataUpdate"))
        proxy.RequestData("ESZ6", 1, day)
        Assert.EndsWith("[5990 5991 5995.5] [5990.25 5991 5995.5] [5990 5991 5995.5] [5990.25 5991 5995.5] [5 5 4] 3", events.WaitFor("OnMinuteDataUpdate ""ESZ6"""))
        proxy.RequestData("ESZ6", 3, day + 0.5)
        Assert.EndsWith("[5995.5] [4] [0] 1", events.WaitFor("OnTickDataUpdate ""ESZ6"""))
        ' A day with no ticks still gives a reply: every array is Nothing and the count is 0.
        proxy.RequestData("ESZ6", 3, day + 4)
        Assert.Equal("OnTickDataUpdate ""ESZ6"" Nothing Nothing Nothing Nothing 0", events.WaitFor("OnTickDataUpdate"))
        proxy.RequestData("ESZ6", 3, day + 4 + 10 / 24)
        Assert.Equal("OnTickDataUpdate ""ESZ6"" Nothing Nothing Nothing Nothing 0", events.WaitFor("OnTickDataUpdate"))
        ' An unknown symbol produces no data event at all.
        proxy.RequestData("NOPE", 0, day)
        Assert.False(events.Has("OnDailyDataUpdate"))
    End Sub
End Class
