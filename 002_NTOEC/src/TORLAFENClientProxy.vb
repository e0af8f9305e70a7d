' Bridges an order-server event interface to the TORLAFEN client. Caller requests for connection,
' contracts, accounts, orders and data become client calls, and client events are turned into
' plain values and arrays and forwarded to an INTOECEvent sink. Init must run first, because it
' creates the client, the sink and the pending-request list. Symbol-based subscriptions and data
' requests are asynchronous: each queues a reqObject keyed by its symbol lookup ID, and
' local_onSymbolLookupReceived later removes that entry and acts on the first contract returned.
' Historical bars and ticks then come back through the history, bar and tick handlers.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports TORLAFEN
Imports TORLAFEN.CommLib
Imports NTOrderServerTORLAFEN

Public Class TORLAFENClientProxy

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses on the event-processing methods below bind
    ''' to this client instance once Init assigns it.
    ''' </summary>
    Protected WithEvents local_TORLAFENClient As TORLAFEN.API.TORLAFENClient
    ''' <summary>
    ''' Receives every status, error, price, order, depth and data notification this class produces;
    ''' ReportError and all handlers write to it.
    ''' </summary>
    Protected local_Events As NTOrderServerTORLAFEN.INTOECEvent

    ''' <summary>
    ''' Set once in Init from the client's remote-hosting state; ConnectServer and FindContract
    ''' branch on it.
    ''' </summary>
    Protected is_remote As Boolean

    ''' <summary>
    ''' Pending symbol lookups, each tagged with the action to take when its reply arrives. Every
    ''' access is inside SyncLock ReqList.
    ''' </summary>
    Dim ReqList As Generic.List(Of reqObject)

#Region " Util Proc "

    ''' <summary>
    ''' Returns the pending request whose id matches and removes it from the list, so a lookup reply
    ''' is acted on at most once. Returns Nothing when no entry matches, for example for a lookup
    ''' this class did not queue or one already handled.
    ''' </summary>
    Private Function findReq(ByVal ReqId As Integer) As reqObject

        Dim i As Integer
        Dim tmp As reqObject

        findReq = Nothing

        SyncLock ReqList
        For i = 0 To ReqList.Count - 1
            tmp = ReqList.Item(i)
            If (tmp.id = ReqId) Then
                findReq = tmp
                ReqList.Remove(tmp)
                Exit For
            End If
        Next
        End SyncLock

    End Function

#End Region

#Region " API "

    ''' <summary>
    ''' Must run before any other member is called, because ReqList, local_Events and
    ''' local_TORLAFENClient are created here.
    ''' </summary>
    Public Sub Init()

        ' Created first because the subscribe and data methods, and the lookup handler, all lock
        ' and use this list.
        ReqList = New Generic.List(Of reqObject)

        local_Events = New NTOrderServerTORLAFEN.NTOECEventClass()

        ' The instance is created before Global() is read, so local_TORLAFENClient gets the
        ' instance just created.
        Call TORLAFEN.API.TORLAFENClient.CreateInstance(True)
        local_TORLAFENClient = TORLAFEN.API.TORLAFENClient.Global()
        local_TORLAFENClient.UUID = "00000000-0000-0000-0000-000000000000"

        ' If remote hosting is already enabled, the proxy reports a remote-host connection.
        ' Otherwise it enables remote hosting itself and sets EventBatchInterval to 0. Both
        ' outcomes go to the sink as error code 0, used here as an informational message.
        is_remote = local_TORLAFENClient.RemoteHostingEnabled()

        If is_remote Then
            ReportError(0, "Connect to Remote Host Application")
        Else
            local_TORLAFENClient.RemoteHostingEnabled = True
            local_TORLAFENClient.EventBatchInterval = 0
            ReportError(0, "Direct connect to TORLAFEN")
        End If

    End Sub

    ''' <summary>
    ''' Connects only when the client reports its connection as closed. When a remote host already
    ''' has a connection, the current status is sent again so the caller still gets a status update.
    ''' </summary>
    Public Sub ConnectServer(ByVal Username As String, ByVal Password As String, ByVal Server As String, ByVal Port As Integer)
        Try
            If (local_TORLAFENClient.ConnectionClosed()) Then
                local_TORLAFENClient.Connect(Server, Port, Username, Password, True)
            Else
                If is_remote Then
                    local_send_status()
                Else
                End If
            End If
        Catch ex As Exception
            ' Connect failures go to the sink as error code 5 and are not rethrown.
            local_Events.OnError(5, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Disconnects only a fully connected client; any exception during disconnect is ignored.
    ''' </summary>
    Public Sub DisconnectServer()
        Try
            If local_TORLAFENClient.CompleteConnected = True Then
                local_TORLAFENClient.Disconnect()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Thin wrapper over the sink's OnError, so it needs local_Events from Init.
    ''' </summary>
    Private Sub ReportError(ByVal ErrorCode As Integer, ByVal ErrorMsg As String)
        local_Events.OnError(ErrorCode, ErrorMsg)
    End Sub
    ''' <summary>
    ''' Returns the client's contract for Symbol, or Nothing when it is not found or the lookup
    ''' throws, which is reported as code 50. In remote mode a missing Contracts collection is
    ''' reported as code 0 instead of being dereferenced.
    ''' </summary>
    Public Function FindContract(ByVal Symbol As String) As TORLAFEN.Api.Contract

        Dim cx As TORLAFEN.API.Contract = Nothing
        Try
            If is_remote Then
                If local_TORLAFENClient.Contracts IsNot Nothing Then
                    cx = local_TORLAFENClient.Contracts(Symbol)
                Else
                    Call ReportError(0, "Contracts object invalid")
                End If
            Else
                cx = local_TORLAFENClient.Contracts(Symbol)
            End If
            If cx IsNot Nothing Then
                Return cx
            End If
        Catch ex As Exception
            Call ReportError(50, ex.Message)
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Fills the root symbol and expiration year and month from the contract and returns True. When
    ''' no contract is found it returns False and leaves the ByRef arguments unchanged.
    ''' </summary>
    Public Function LookupSymbol(ByVal Symbol As String, ByRef SymRoot As String, ByRef ExpYear As Integer, ByRef ExpMonth As Integer) As Boolean

        Dim cx As TORLAFEN.API.Contract
        LookupSymbol = False

        cx = FindContract(Symbol)

        If cx Is Nothing Then
            Exit Function
        Else
            SymRoot = cx.BaseSymbol
            ExpYear = cx.ExpirationDate.Year
            ExpMonth = cx.ExpirationDate.Month
            LookupSymbol = True
        End If

    End Function
    ''' <summary>
    ''' Builds a 3-row table. Row 0 holds account names, row 1 balances and row 2 settle PnL, with
    ''' labels in column 0. Account i uses column 2i+1 for its value and 2i+2 for display flags.
    ''' With 2 accounts the array is (2,4) and the second account fills columns 3 and 4. With no
    ''' accounts AccountInfo is left unchanged.
    ''' </summary>
    Public Sub GetAccountInfo(ByRef AccountInfo As Object)

        Dim i, k, count As Integer
        Dim x As TORLAFEN.API.Account

        count = local_TORLAFENClient.Accounts.Count

        If count <= 0 Then
            Exit Sub
        End If

        ReDim AccountInfo(2, 2 * count)

        AccountInfo(0, 0) = "Account"
        AccountInfo(1, 0) = "Balance"
        AccountInfo(2, 0) = "Settle PnL"

        For i = 0 To count - 1
            x = local_TORLAFENClient.Accounts.GetByIndex(i)
            k = i * 2
            AccountInfo(0, k + 1) = x.Name
            AccountInfo(0, k + 2) = NTAccountInfo_DefaultColor Or NTAccountInfo_IsStr
            ' Balance is net liquidating value minus settle PnL. For example, 10500 and 500 give
            ' 10000.
            AccountInfo(1, k + 1) = x.TotalBalance.NetLiquidatingValue - x.TotalBalance.SettlePnL
            AccountInfo(1, k + 2) = NTAccountInfo_DefaultColor Or NTAccountInfo_IsDollar
            AccountInfo(2, k + 1) = x.TotalBalance.SettlePnL
            AccountInfo(2, k + 2) = NTAccountInfo_DefaultColor Or NTAccountInfo_IsDollar
        Next

    End Sub

    ''' <summary>
    ''' Returns the new order's ID, or 0 when the contract is unknown, the draft still has invalid
    ''' parts, or sending throws. An unrecognised side, type or time-in-force is reported as code
    ''' 100 but does not stop the method. GetInvalidParts then decides whether the draft is sent.
    ''' </summary>
    Public Function SubmitOrder(ByVal Account As String, ByVal Symbol As String, ByVal OrderType As Integer, ByVal OrderMod As Integer, ByVal OrderPrice As Double, ByVal OrderSize As Integer, ByVal OrderTIF As Integer) As Integer

        Dim cx As TORLAFEN.API.Contract
        Dim oparts As TORLAFEN.API.OrderParts
        Dim order As TORLAFEN.API.Order
        Dim draft As TORLAFEN.API.OrderDraft

        SubmitOrder = 0

        cx = FindContract(Symbol)

        If cx Is Nothing Then
            Exit Function
        End If

        draft = local_TORLAFENClient.CreateDraft()

        With draft

            ' An empty account name selects the client's first account.
            If Account = "" Then
                .Account = local_TORLAFENClient.Accounts.First
            Else
                .Account = local_TORLAFENClient.Accounts.Item(Account)
            End If

            .Contract = cx

            If OrderType = NTOrderType_Buy Then
                .Side = TORLAFEN.Data.OrderSide.BUY
            ElseIf OrderType = NTOrderType_Sell Then
                .Side = TORLAFEN.Data.OrderSide.SELL
            Else
                local_Events.OnError(100, "Order Side Error")
            End If

            If OrderMod = NTOrderMod_Market Then
                .Type = TORLAFEN.Data.OrderType.MARKET
            ElseIf OrderMod = NTOrderMod_Limit Then
                .Type = TORLAFEN.Data.OrderType.LIMIT
            ElseIf OrderMod = NTOrderMod_Stop Then
                .Type = TORLAFEN.Data.OrderType.STOP
            ElseIf OrderMod = NTOrderMod_StopLimit Then
                .Type = TORLAFEN.Data.OrderType.STOPLIMIT
                ' For a stop-limit order both Price2 and Price are set to the same OrderPrice.
                .Price2 = OrderPrice
            Else
                local_Events.OnError(100, "Order Mod Error")
            End If

            .Price = OrderPrice
            .Quantity = OrderSize

            ' Day is sent as the FOK flag and good-til-cancel as GTC. update_order_status_ maps
            ' these flags back the same way.
            If OrderTIF = NTOrderTimeFrame_Day Then
                .Flags = TORLAFEN.Data.OrderFlags.FOK
            ElseIf OrderTIF = NTOrderTimeFrame_GoodTilCancel Then
                .Flags = TORLAFEN.Data.OrderFlags.GTC
            Else
                local_Events.OnError(100, "Order TIF Error")
            End If

            oparts = .GetInvalidParts()

            If Not oparts = 0 Then
                local_Events.OnError(100, "Order Parts Missing Error")
            Else
                Try
                    order = local_TORLAFENClient.SendOrder(draft)
                    SubmitOrder = order.ID
                Catch
                    local_Events.OnError(100, "Order Placement Error")
                End Try
            End If

        End With

    End Function
    ''' <summary>
    ''' Looks the order up by ID; an ID with no matching order is ignored silently.
    ''' </summary>
    Public Sub CancelOrder(ByVal OrderId As Integer)

        Dim o As TORLAFEN.API.Order

        o = local_TORLAFENClient.Orders.Item(OrderId)
        If o Is Nothing Then
            Exit Sub
        End If

        local_TORLAFENClient.CancelOrder(o)

    End Sub
    ''' <summary>
    ''' Returns the account names as a zero-based array of Count slots. The first account goes in
    ''' slot 0, and the loop adds every other name that differs from it. With unique names all Count
    ''' slots are filled. Each extra account sharing the first one's name leaves a trailing slot
    ''' empty. With no accounts AccountList is left unchanged.
    ''' </summary>
    Public Sub GetAccountList(ByRef AccountList As Object)

        Dim i, k, count As Integer
        Dim x As TORLAFEN.API.Account
        Dim acc As String
        Dim tmp As String

        count = local_TORLAFENClient.Accounts.Count

        If count <= 0 Then
            Exit Sub
        End If

        ReDim AccountList(count - 1)

        x = local_TORLAFENClient.Accounts.First

        acc = x.Name
        AccountList(0) = acc
        k = 1

        For i = 0 To count - 1
            x = local_TORLAFENClient.Accounts.GetByIndex(i)
            tmp = x.Name
            If Not acc = tmp Then
                AccountList(k) = tmp
                k = k + 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns early when there is no account. Otherwise it pushes the current status of every
    ''' order in the client through the same path as live order events.
    ''' </summary>
    Public Sub GetAllOrders()

        Dim x As TORLAFEN.API.Account

        Dim o As TORLAFEN.API.Order

        x = local_TORLAFENClient.Accounts.First

        If x Is Nothing Then
            Exit Sub
        End If

        For Each o In local_TORLAFENClient.Orders
            update_order_status_(o)
        Next

    End Sub


    ''' <summary>
    ''' The lookup is started inside the lock. findReq takes the same lock, so a reply handled on
    ''' another thread cannot search the list until this request has been added. Request type 1
    ''' means full contract subscription.
    ''' </summary>
    Public Sub SubscribeContract(ByVal Symbol As String)
        Dim sc As TORLAFEN.API.SymbolLookupCriteria
        Dim r As reqObject

        SyncLock ReqList
        sc = local_TORLAFENClient.SymbolLookup(Symbol)
        r = New reqObject
        r.id = sc.ID
        r.reqtype = 1

        ReqList.Add(r)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues request type 2; the lookup handler unsubscribes the first matching contract.
    ''' </summary>
    Public Sub UnsubscribeContract(ByVal Symbol As String)
        Dim sc As TORLAFEN.API.SymbolLookupCriteria
        Dim r As reqObject

        SyncLock ReqList
        sc = local_TORLAFENClient.SymbolLookup(Symbol)
        r = New reqObject
        r.id = sc.ID
        r.reqtype = 2

        ReqList.Add(r)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues request type 3; the lookup handler subscribes market depth for the first matching
    ''' contract.
    ''' </summary>
    Public Sub SubscribeDepth(ByVal symbol As String)
        Dim sc As TORLAFEN.API.SymbolLookupCriteria
        Dim r As reqObject

        SyncLock ReqList
        sc = local_TORLAFENClient.SymbolLookup(symbol)
        r = New reqObject
        r.id = sc.ID
        r.reqtype = 3

        ReqList.Add(r)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues request type 4; the lookup handler unsubscribes market depth.
    ''' </summary>
    Public Sub UnsubscribeDepth(ByVal Symbol As String)

        Dim sc As TORLAFEN.API.SymbolLookupCriteria
        Dim r As reqObject

        SyncLock ReqList
        sc = local_TORLAFENClient.SymbolLookup(Symbol)
        r = New reqObject
        r.id = sc.ID
        r.reqtype = 4

        ReqList.Add(r)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Request type 5 also keeps the symbol, data type and target date, because the lookup reply
    ''' carries only the contract. These values are passed to local_RequestData later.
    ''' </summary>
    Public Sub RequestData(ByVal Symbol As String, ByVal DataType As Integer, ByVal TargetDate As Double)
        Dim sc As TORLAFEN.API.SymbolLookupCriteria
        Dim r As reqObject

        SyncLock ReqList
        sc = local_TORLAFENClient.SymbolLookup(Symbol)
        r = New reqObject
        r.id = sc.ID
        r.reqtype = 5
        r.Symbol = Symbol
        r.DataType = DataType
        r.TargetDate = TargetDate

        ReqList.Add(r)
        End SyncLock
    End Sub

    ''' <summary>
    ''' TargetDate is an OLE Automation date. DataType 0 requests day bars, 1 second bars and 3
    ''' ticks; any other value does nothing. A Nothing contract produces an empty update with count
    ''' 0 for that data type, so the caller still gets a reply.
    ''' </summary>
    Public Sub local_RequestData(ByVal contract As TORLAFEN.API.Contract, ByVal Symbol As String, ByVal DataType As Integer, ByVal TargetDate As Double)

        If DataType = 0 Then

            If contract Is Nothing Then
                Call local_Events.OnDailyDataUpdate(Symbol, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0)
                Exit Sub
            End If

            Dim ldate, hdate As Date
            ldate = Date.FromOADate(TargetDate)
            ' Daily history runs from January 1 of the target's year up to the current local time.
            ' A target in June therefore requests bars from January 1 of that same year onward.
            hdate = DateSerial(ldate.Year, 1, 1)
            Dim toDate As Date

            toDate = Now
            Try
                local_TORLAFENClient.RequestBars(contract, hdate, toDate, TORLAFEN.Data.SubscriptionType.DayBar, 1)
            Catch
                local_Events.OnError(99, "Failed Daily Request")
            End Try

        ElseIf DataType = 1 Then

            If contract Is Nothing Then
                Call local_Events.OnMinuteDataUpdate(Symbol, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0)
                Exit Sub
            End If

            Dim ldate, hdate As Date
            Dim toDate As Date
            Dim nowUtc As Date
            ldate = Date.FromOADate(TargetDate)
            hdate = ldate
            ' The window covers the target day up to one millisecond before the next midnight and
            ' is capped at the current UTC time. For example, a target of 00:00 on the current day
            ' ends at now rather than 23:59:59.999.
            toDate = ldate.AddDays(1).AddMilliseconds(-1)
            nowUtc = Date.UtcNow
            If toDate > nowUtc Then
                toDate = nowUtc
            End If

            Try
                local_TORLAFENClient.RequestBars(contract, hdate, toDate, TORLAFEN.Data.SubscriptionType.SecondBar, 1)
            Catch
                local_Events.OnError(99, "Failed Minute Request")
            End Try

        ElseIf DataType = 3 Then


            If contract Is Nothing Then
                Call local_Events.OnTickDataUpdate(Symbol, Nothing, Nothing, Nothing, Nothing, 0)
                Exit Sub
            End If

            Dim ldate, hdate As Date
            Dim toDate As Date
            ldate = Date.FromOADate(TargetDate)
            hdate = ldate
            ' Tick history covers three hours less one millisecond, for example 06:00 to
            ' 08:59:59.999. local_OnTicksReceived advances this window in three-hour steps while
            ' it comes back empty.
            toDate = hdate.AddHours(3).AddMilliseconds(-1)

            Try
                local_TORLAFENClient.RequestTicks(contract, hdate, toDate)
            Catch
                local_Events.OnError(99, "Failed Ticks Request")
            End Try


        Else
        End If

    End Sub

#End Region

#Region " Event Processing "

    ''' <summary>
    ''' Sends status 1 when the client is fully connected and 2 otherwise. local_OnDisconnected uses
    ''' 3.
    ''' </summary>
    Private Sub local_send_status()

        If local_TORLAFENClient.CompleteConnected Then
            local_Events.OnStatusUpdate(1)
        Else
            local_Events.OnStatusUpdate(2)
        End If

    End Sub
    Private Sub local_OnLoginComplete() Handles local_TORLAFENClient.OnLoginComplete

        Call local_send_status()

        Try
        Catch
            Call ReportError(7, "Failed to load base contracts")
        End Try

    End Sub
    Private Sub local_OnContractsChanged(ByVal bc As TORLAFEN.API.BaseContract) Handles local_TORLAFENClient.OnContractsChanged

    End Sub
    ''' <summary>
    ''' Sends status 2 before reporting error 6, so the caller sees the not-connected state along
    ''' with the failure.
    ''' </summary>
    Private Sub local_OnLoginFailed(ByVal Reason As TORLAFEN.Data.FailReason) Handles local_TORLAFENClient.OnLoginFailed
        local_Events.OnStatusUpdate(2)
        Call ReportError(6, "Login failed")
    End Sub
    Private Sub local_OnDisconnected(ByVal Unexpected As Boolean) Handles local_TORLAFENClient.OnDisconnected
        local_Events.OnStatusUpdate(3)
    End Sub

    Private Sub local_OnPriceChanged(ByVal Contract As TORLAFEN.API.Contract, ByVal Price As TORLAFEN.API.Price) Handles local_TORLAFENClient.OnPriceChanged
        ' Forwards the full quote; the last trade time is converted to an OLE Automation date for
        ' the sink.
        local_Events.OnPriceUpdate(Contract.Symbol, Price.AskPrice, Price.AskVol, Price.BidPrice, Price.BidVol, Price.LastDateTime.ToOADate, Price.LastPrice, Price.LastVol, Price.OpenPrice, Price.HighPrice, Price.LowPrice, Price.TotalVol, Price.OpenInterest, Price.Settlement)

    End Sub
    Private Sub local_OnPriceTick(ByVal Contract As TORLAFEN.API.Contract, ByVal Price As TORLAFEN.API.Price) Handles local_TORLAFENClient.OnPriceTick
    End Sub

    ''' <summary>
    ''' Reports the net position's price and volume for the account and contract symbol.
    ''' </summary>
    Private Sub local_OnAvgPositionChanged(ByVal Account As TORLAFEN.API.Account, ByVal ContractPosition As TORLAFEN.API.Position) Handles local_TORLAFENClient.OnAvgPositionChanged
        local_Events.OnPositionStatusUpdate(Account.Name, ContractPosition.Contract.Symbol, ContractPosition.Net.Price, ContractPosition.Net.Volume)
    End Sub
    Private Sub local_OnAccountSummaryChanged(ByVal Account As TORLAFEN.API.Account, ByVal Currency As TORLAFEN.API.Currency) Handles local_TORLAFENClient.OnAccountSummaryChanged
    End Sub
    Private Sub local_OnBalanceChanged(ByVal Account As TORLAFEN.API.Account, ByVal Currency As TORLAFEN.API.Currency) Handles local_TORLAFENClient.OnBalanceChanged
    End Sub
    Private Sub local_OnCommandUpdated(ByVal Order As TORLAFEN.API.Order, ByVal Command As TORLAFEN.API.Command) Handles local_TORLAFENClient.OnCommandUpdated
    End Sub
    Private Sub local_OnOrderConfirmed(ByVal Order As TORLAFEN.API.Order, ByVal OldOrderID As Integer) Handles local_TORLAFENClient.OnOrderConfirmed
        ' Passes both the previous and the confirmed ID, so the receiver can relate an order it
        ' already knows to its new ID.
        local_Events.OnOrderIDAssigned(OldOrderID, Order.ID)
    End Sub
    Private Sub local_OnOrderStateChanged(ByVal Order As TORLAFEN.API.Order, ByVal OldOrderState As TORLAFEN.Data.OrderState) Handles local_TORLAFENClient.OnOrderStateChanged
        update_order_status_(Order)
    End Sub
    Private Sub local_OnOrderFilled(ByVal Order As TORLAFEN.API.Order, ByVal Fill As TORLAFEN.API.Fill) Handles local_TORLAFENClient.OnOrderFilled
        update_order_status_(Order)

    End Sub

    ''' <summary>
    ''' Converts an order to the sink's integer codes. A Completed order is Filled only when its
    ''' filled quantity reaches the order quantity. Otherwise orderstate, like any unmatched side,
    ''' type or flags value, keeps its default of 0. Fill quantity and average price come from the
    ''' order's fills.
    ''' </summary>
    Private Sub update_order_status_(ByVal Order As TORLAFEN.API.Order)
        Dim orderstate As Integer
        Dim ordersize As Integer
        Dim orderside As Integer
        Dim ordermod As Integer
        Dim ordertif As Integer
        Dim order_avg_price As Double

        With Order

            ordersize = Order.Fills.TotalQuantity
            order_avg_price = Order.Fills.AvgPrice

            If .CurrentState = TORLAFEN.Data.OrderState.Completed Then
                If ordersize >= .Quantity Then
                    orderstate = NTOrderStatus_Filled
                End If

            ElseIf .CurrentState = TORLAFEN.Data.OrderState.CANCELLED Then
                orderstate = NTOrderStatus_Cancelled
            ElseIf .CurrentState = TORLAFEN.Data.OrderState.REJECTED Then
                orderstate = NTOrderStatus_BrokerRejected
            Else
                orderstate = NTOrderStatus_Open
            End If

            If .Side = TORLAFEN.Data.OrderSide.BUY Then
                orderside = NTOrderType_Buy
            ElseIf .Side = TORLAFEN.Data.OrderSide.SELL Then
                orderside = NTOrderType_Sell
            Else
            End If

            If .Type = TORLAFEN.Data.OrderType.MARKET Then
                ordermod = NTOrderMod_Market
            ElseIf .Type = TORLAFEN.Data.OrderType.LIMIT Then
                ordermod = NTOrderMod_Limit
            ElseIf .Type = TORLAFEN.Data.OrderType.STOP Then
                ordermod = NTOrderMod_Stop
            ElseIf .Type = TORLAFEN.Data.OrderType.STOPLIMIT Then
                ordermod = NTOrderMod_StopLimit
            Else
            End If

            If .Flags = TORLAFEN.Data.OrderFlags.FOK Then
                ordertif = NTOrderTimeFrame_Day
            ElseIf .Flags = TORLAFEN.Data.OrderFlags.GTC Then
                ordertif = NTOrderTimeFrame_GoodTilCancel
            Else
            End If

        End With

        Try
            ' Exceptions raised while building or delivering the update are ignored, so one
            ' failing order does not stop GetAllOrders' loop.
            local_Events.OnOrderStatusUpdate(Order.ID, Order.Account.Name, Order.Contract.Symbol, orderside, ordermod, Order.Quantity, Order.Price, ordertif, orderstate, ordersize, order_avg_price)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Each of the four depth arrays is sized from its own source, so ask and bid sides may differ
    ''' in length. An empty side becomes a zero-length array. Sizes are converted to Integer on
    ''' copy.
    ''' </summary>
    Private Sub local_OnDOMChanged(ByVal Contract As TORLAFEN.API.Contract) Handles local_TORLAFENClient.OnDOMChanged

        Dim i As Integer
        Dim dom As TORLAFEN.API.DOM
        Dim BidPrice(), AskPrice() As Double
        Dim BidSize(), AskSize() As Integer

        dom = Contract.Dom

        ReDim AskPrice(dom.AskLevels.Length - 1)
        For i = 0 To dom.AskLevels.Length - 1
            AskPrice(i) = dom.AskLevels(i)
        Next

        ReDim AskSize(dom.AskSizes.Length - 1)
        For i = 0 To dom.AskSizes.Length - 1
            AskSize(i) = dom.AskSizes(i)
        Next

        ReDim BidPrice(dom.BidLevels.Length - 1)
        For i = 0 To dom.BidLevels.Length - 1
            BidPrice(i) = dom.BidLevels(i)
        Next

        ReDim BidSize(dom.BidSizes.Length - 1)
        For i = 0 To dom.BidSizes.Length - 1
            BidSize(i) = dom.BidSizes(i)
        Next

        Try
            local_Events.OnDepthUpdate(Contract.Symbol, AskPrice, AskSize, BidPrice, BidSize)
        Catch
        End Try

    End Sub
    Private Sub local_OnNewsMessage(ByVal Channel As String, ByVal Message As String) Handles local_TORLAFENClient.OnNewsMessage
    End Sub
    Private Sub local_OnError(ByVal ex As System.Exception) Handles local_TORLAFENClient.OnError
    End Sub

    ''' <summary>
    ''' History replies are always reported as daily data, whatever the subscription type. Open
    ''' interest is filled with 0 for every bar. With no bars every array is Nothing and the count
    ''' is 0.
    ''' </summary>
    Private Sub local_OnHistoryReceived(ByVal Subscription As TORLAFEN.API.Subscription, ByVal Bars() As TORLAFEN.API.Bar) Handles local_TORLAFENClient.OnHistoryReceived

        Dim i, itotal As Integer
        Dim OpenPrice(), HighPrice(), LowPrice(), ClosePrice() As Double
        Dim Vol(), Open_Interest() As Integer
        Dim TimeArray() As Double

        itotal = Bars.Length

        If Not itotal > 0 Then

            TimeArray = Nothing

            HighPrice = Nothing
            LowPrice = Nothing
            ClosePrice = Nothing

            OpenPrice = Nothing

            Vol = Nothing
            Open_Interest = Nothing

        Else

            ReDim TimeArray(itotal - 1)
            ReDim OpenPrice(itotal - 1)
            ReDim HighPrice(itotal - 1)
            ReDim LowPrice(itotal - 1)
            ReDim ClosePrice(itotal - 1)
            ReDim Vol(itotal - 1)
            ReDim Open_Interest(itotal - 1)

            For i = 0 To itotal - 1

                TimeArray(i) = Bars(i).Timestamp.ToOADate
                OpenPrice(i) = Bars(i).Open
                HighPrice(i) = Bars(i).High
                LowPrice(i) = Bars(i).Low
                ClosePrice(i) = Bars(i).Close
                Vol(i) = Bars(i).Volume
                Open_Interest(i) = 0

            Next

        End If

        Try
            local_Events.OnDailyDataUpdate(Subscription.Contract.Symbol, TimeArray, OpenPrice, HighPrice, LowPrice, ClosePrice, Vol, Open_Interest, itotal)
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Routing depends on the subscription. Second bars with an interval of 1440 or more are
    ''' reported as daily data, and shorter intervals as minute data. Day bars are reported as daily
    ''' data. Any other subscription type is not reported. Open interest is zero-filled here too.
    ''' </summary>
    Private Sub local_OnBarReceived(ByVal Subscription As TORLAFEN.API.Subscription, ByVal Bars() As TORLAFEN.API.Bar) Handles local_TORLAFENClient.OnBarsReceived

        Dim i, itotal As Integer
        Dim OpenPrice(), HighPrice(), LowPrice(), ClosePrice() As Double
        Dim Vol(), Open_Interest() As Integer
        Dim TimeArray() As Double

        itotal = Bars.Length

        If itotal <= 0 Then

            TimeArray = Nothing

            HighPrice = Nothing
            LowPrice = Nothing
            ClosePrice = Nothing

            OpenPrice = Nothing

            Vol = Nothing
            Open_Interest = Nothing

        Else

            ReDim TimeArray(itotal - 1)
            ReDim OpenPrice(itotal - 1)
            ReDim HighPrice(itotal - 1)
            ReDim LowPrice(itotal - 1)
            ReDim ClosePrice(itotal - 1)
            ReDim Vol(itotal - 1)
            ReDim Open_Interest(itotal - 1)

            For i = 0 To itotal - 1

                TimeArray(i) = Bars(i).Timestamp.ToOADate
                OpenPrice(i) = Bars(i).Open
                HighPrice(i) = Bars(i).High
                LowPrice(i) = Bars(i).Low
                ClosePrice(i) = Bars(i).Close
                Vol(i) = Bars(i).Volume
                Open_Interest(i) = 0

            Next

        End If

        If Subscription.Type = TORLAFEN.Data.SubscriptionType.SecondBar Then
            Try
                If Subscription.IntInterval >= 1440 Then
                    local_Events.OnDailyDataUpdate(Subscription.Contract.Symbol, TimeArray, OpenPrice, HighPrice, LowPrice, ClosePrice, Vol, Open_Interest, itotal)
                Else
                    local_Events.OnMinuteDataUpdate(Subscription.Contract.Symbol, TimeArray, OpenPrice, HighPrice, LowPrice, ClosePrice, Vol, itotal)
                End If
            Catch
            End Try
        ElseIf Subscription.Type = TORLAFEN.Data.SubscriptionType.DayBar Then
            Try
                local_Events.OnDailyDataUpdate(Subscription.Contract.Symbol, TimeArray, OpenPrice, HighPrice, LowPrice, ClosePrice, Vol, Open_Interest, itotal)
            Catch
            End Try
        End If


    End Sub
    ''' <summary>
    ''' An updatable subscription streams each tick to OnStreamUpdate one at a time, with no
    ''' empty-window handling. Any other subscription is treated as a historical batch and delivered
    ''' as arrays through OnTickDataUpdate.
    ''' </summary>
    Private Sub local_OnTicksReceived(ByVal Subscription As TORLAFEN.API.Subscription, ByVal Ticks As TORLAFEN.API.Ticks) Handles local_TORLAFENClient.OnTicksReceived

        Dim i As Integer
        Dim itotal As Integer
        Dim TmpStart, TmpEnd, ltime As Date
        Dim pArray(), TimeArray() As Double
        Dim vArray(), SD() As Integer

        itotal = Ticks.Prices.Length

        If Subscription.Updatable Then

            For i = 0 To itotal - 1
                local_Events.OnStreamUpdate(Subscription.Contract.Symbol, Ticks.Timestamps(i).ToOADate, CDbl(Ticks.Prices(i)), CInt(Ticks.Volumes(i)), CInt(Ticks.Types(i)))
            Next

        Else

            If itotal <= 0 Then

                ' An empty historical tick window that ends before 23:00 of its start's day is not reported.
                ' Instead the next three-hour window is requested, starting three hours after this
                ' one's start. For example, an empty 06:00 to 08:59:59.999 window leads to a
                ' request for 09:00 to 11:59:59.999. This repeats until a window returns ticks or
                ' reaches hour 23 or the next day, and only then is an empty update with count 0 sent.
                ' If the next request fails, the error is reported and the empty update is sent.
                If Subscription.End.Hour < 23 And Subscription.End.Date = Subscription.Start.Date Then

                    TmpStart = Subscription.Start
                    ltime = TmpStart.AddHours(3)
                    TmpEnd = ltime.AddHours(3)
                    Dim toDate As Date
                    toDate = TmpEnd.AddMilliseconds(-1)

                    Try
                        local_TORLAFENClient.RequestTicks(Subscription.Contract, ltime, toDate)
                        ' Returns without an update; the next window's reply re-enters this
                        ' handler.
                        Exit Sub
                    Catch
                        local_Events.OnError(99, "Failed Ticks Request")
                    End Try

                Else
                    TimeArray = Nothing
                    pArray = Nothing
                    vArray = Nothing
                    SD = Nothing
                End If


            Else

                ReDim TimeArray(itotal - 1)
                ReDim pArray(itotal - 1)
                ReDim vArray(itotal - 1)
                ReDim SD(itotal - 1)

                For i = 0 To itotal - 1
                    TimeArray(i) = Ticks.Timestamps(i).ToOADate
                    pArray(i) = Ticks.Prices(i)
                    vArray(i) = Ticks.Volumes(i)
                    SD(i) = Ticks.Types(i)
                Next

            End If

            Try
                local_Events.OnTickDataUpdate(Subscription.Contract.Symbol, TimeArray, pArray, vArray, SD, itotal)
            Catch
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The matching pending request is removed before anything else. A reply with no pending
    ''' request is ignored. A reply with an empty contract list consumes its request without any
    ''' report. Only the first contract in the list is used.
    ''' </summary>
    Private Sub local_onSymbolLookupReceived(ByVal s As TORLAFEN.API.SymbolLookupCriteria, ByVal cs As TORLAFEN.API.ContractList) Handles local_TORLAFENClient.OnSymbolLookupReceived
        Dim c As TORLAFEN.API.Contract
        Dim tmpreq As reqObject

        tmpreq = findReq(s.ID)

        If tmpreq Is Nothing Then
            Exit Sub
        End If

        If cs.Count = 0 Then
            Exit Sub
        End If

        c = cs.First
        If tmpreq.reqtype = 1 Then
            Try
                ' The spec update is sent before subscribing. Quotes and ticks from the current
                ' UTC time are then subscribed, and a failure at any step is reported as code 2.
                local_Events.OnSpecUpdate(c.Symbol, c.ContractSize, c.Month, c.Year, c.PriceMultiplier, c.TickSize, CStr(c.Exchange.ID), c.Name)
                local_TORLAFENClient.Subscribe(c)
                local_TORLAFENClient.SubscribeTicks(c, Date.UtcNow)
            Catch
                ReportError(2, "Subscribe Error - Subscribe call failed")
            End Try
        ElseIf tmpreq.reqtype = 2 Then
            local_TORLAFENClient.Unsubscribe(c)
        ElseIf tmpreq.reqtype = 3 Then
            local_TORLAFENClient.SubscribeDOM(c)
        ElseIf tmpreq.reqtype = 4 Then
            local_TORLAFENClient.UnsubscribeDOM(c)
        ElseIf tmpreq.reqtype = 5 Then
            ' The saved symbol, data type and date are handed on with the resolved contract, which
            ' starts the actual historical request.
            local_RequestData(c, tmpreq.Symbol, tmpreq.DataType, tmpreq.TargetDate)
        Else
        End If

        tmpreq = Nothing

    End Sub

#End Region

End Class
