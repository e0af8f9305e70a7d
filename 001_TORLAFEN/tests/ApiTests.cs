/*
 * Exercises TORLAFENClient end to end against a TORLAFENServer built from market.json and running
 * in the same process. xUnit creates a new instance per test, so each test gets a fresh server and
 * client and disposes the server afterwards. The constructor turns client events into short
 * strings stored in events. WaitFor blocks until a string with a given prefix appears and removes
 * it, so each test asserts on the replies in the order they arrive. Expected names, prices and
 * sizes come from the server's data file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TORLAFEN.API;
using TORLAFEN.Data;
using TORLAFEN.Server;
using Xunit;

namespace TORLAFEN.Tests
{
    public class ApiTests : IDisposable
    {
        readonly TORLAFENServer server = new TORLAFENServer("market.json", 0);
        /// <summary>
        /// Not global, so the tests never set what Global() returns.
        /// </summary>
        readonly TORLAFENClient client = TORLAFENClient.CreateInstance(false);
        readonly List<string> events = new List<string>();

        public ApiTests()
        {
            server.Start();
            client.OnLoginComplete += () => Add("login");
            client.OnLoginFailed += r => Add("failed " + r);
            client.OnDisconnected += u => Add("disconnected " + u);
            client.OnOrderConfirmed += (o, old) => Add($"confirmed {old} {o.ID}");
            client.OnOrderStateChanged += (o, old) => Add($"state {o.ID} {old} {o.CurrentState}");
            client.OnOrderFilled += (o, f) => Add($"filled {o.ID} {f.Quantity}@{f.Price}");
            client.OnCommandUpdated += (o, c) => Add($"command {o.ID} {c.State}");
            client.OnAvgPositionChanged += (a, p) => Add($"position {a.Name} {p.Contract.Symbol} {p.Net.Volume}@{p.Net.Price}");
            client.OnSymbolLookupReceived += (s, cs) => Add($"lookup {s.ID} {string.Join(",", cs.Select(c => c.Symbol))}");
            client.OnPriceChanged += (c, p) => Add($"price {c.Symbol} {p.BidPrice}/{p.AskPrice} last {p.LastVol}@{p.LastPrice} ohl {p.OpenPrice} {p.HighPrice} {p.LowPrice} vol {p.TotalVol}");
            client.OnDOMChanged += c => Add($"dom {c.Symbol} {c.Dom.AskLevels.Length} {c.Dom.BidLevels.Length} {c.Dom.BidSizes[0]}");
            client.OnBarsReceived += (s, bars) => Add($"bars {s.Type} {s.IntInterval} {s.Updatable} " + string.Join(",", bars.Select(b => $"{b.Timestamp:dd HH:mm:ss} {b.Open} {b.High} {b.Low} {b.Close} {b.Volume}")));
            client.OnTicksReceived += (s, t) => Add($"ticks {s.Updatable} {t.Prices.Length} " + string.Join(",", t.Volumes.Select((v, i) => $"{v}@{t.Prices[i]}")));
        }

        public void Dispose()
        {
            server.Dispose();
        }

        /// <summary>
        /// PulseAll wakes any WaitFor blocked on the list.
        /// </summary>
        void Add(string e) { lock (events) { events.Add(e); Monitor.PulseAll(events); } }

        string WaitFor(string prefix)
        {
            lock (events)
            {
                // One 10-second deadline covers the whole wait; the remaining time is recomputed
                // on each wake-up.
                var until = DateTime.UtcNow.AddSeconds(10);
                string found;
                while ((found = events.FirstOrDefault(e => e.StartsWith(prefix))) == null)
                    Assert.True(Monitor.Wait(events, until - DateTime.UtcNow), "no event " + prefix + " in " + string.Join(" | ", events));
                // Removing the match lets the next WaitFor with the same prefix find a later
                // event.
                events.Remove(found);
                return found;
            }
        }

        void Login(bool encrypted = true)
        {
            client.Connect("127.0.0.1", server.Port, "trader", "secret", encrypted);
            WaitFor("login");
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void LogonFillsAccountsBalancesAndContracts(bool encrypted)
        {
            Login(encrypted);
            Assert.True(client.CompleteConnected);
            // Accounts keep the order in which the logon reply listed them.
            Assert.Equal(new[] { "ACC1", "ACC2" }, new[] { client.Accounts.GetByIndex(0).Name, client.Accounts.GetByIndex(1).Name });
            Assert.Equal(2, client.Accounts.Count);
            Assert.Equal(-250, client.Accounts["ACC2"].TotalBalance.SettlePnL);
            Assert.Equal(10500, client.Accounts.First.TotalBalance.NetLiquidatingValue);
            Assert.Null(client.Accounts["ACC3"]);
            var c = client.Contracts["CLF7"];
            Assert.Equal(("CL", "Crude Oil", "NYMEX", 1000.0, 0.01, 1, 2027), (c.BaseSymbol, c.Name, c.Exchange.Name, c.ContractSize, c.TickSize, c.Month, c.Year));
            // Unknown names and symbols give null rather than throwing.
            Assert.Null(client.Contracts["XXX"]);
        }

        [Theory]
        [InlineData(true, "secret2", "WrongPassword")]
        [InlineData(false, "secret2", "WrongPassword")]
        [InlineData(true, "nobody", "UnknownUser")]
        public void BadLogonFailsAndCloses(bool encrypted, string who, string reason)
        {
            // The "nobody" case uses an unknown user name; the others use a known user with a
            // wrong password.
            client.Connect("127.0.0.1", server.Port, who == "nobody" ? who : "trader", who, encrypted);
            Assert.Equal("failed " + reason, WaitFor("failed"));
            Assert.False(client.CompleteConnected);
            // The client stops the connection itself after a failed logon, and this waits up to 5
            // seconds for the close.
            SpinWait.SpinUntil(() => client.ConnectionClosed, 5000);
            Assert.True(client.ConnectionClosed);
            // No disconnected event is raised because the link never completed logon.
            Assert.DoesNotContain(events, e => e.StartsWith("disconnected"));
        }

        [Fact]
        public void ConnectThrowsWhenNothingListens()
        {
            int port = server.Port;
            // With the server disposed nothing listens on the port, so the socket connect inside
            // Connect throws.
            server.Dispose();
            Assert.ThrowsAny<Exception>(() => client.Connect("127.0.0.1", port, "trader", "secret", true));
        }

        [Fact]
        public void DisconnectIsExpectedAndADroppedServerIsNot()
        {
            Login();
            client.Disconnect();
            // False for a close requested through Disconnect and True after the server drops the
            // link; the same client logs on again in between.
            Assert.Equal("disconnected False", WaitFor("disconnected"));
            Assert.True(client.ConnectionClosed);
            Login();
            server.DropClients();
            Assert.Equal("disconnected True", WaitFor("disconnected"));
        }

        OrderDraft Draft(OrderSide side, OrderType type, double price, int qty = 2)
        {
            var d = client.CreateDraft();
            d.Account = client.Accounts.First;
            d.Contract = client.Contracts["ESZ6"];
            d.Side = side;
            d.Type = type;
            // Price is set even for market orders, which GetInvalidParts accepts.
            d.Price = price;
            d.Quantity = qty;
            return d;
        }

        [Fact]
        public void MarketOrderIsConfirmedFilledAndMovesThePosition()
        {
            Login();
            var order = client.SendOrder(Draft(OrderSide.Buy, OrderType.Market, 0));
            // Local ID -1 is replaced by server ID 1, and each state event shows the old state
            // before the new one.
            Assert.Equal("confirmed -1 1", WaitFor("confirmed"));
            Assert.Equal("state 1 Sent Working", WaitFor("state"));
            Assert.Equal("filled 1 2@6000.25", WaitFor("filled"));
            Assert.Equal("state 1 Working Completed", WaitFor("state"));
            Assert.Equal("position ACC1 ESZ6 2@6000.25", WaitFor("position"));
            // Confirmation re-keys the same object, so the reference SendOrder returned is the one
            // stored under ID 1.
            Assert.Same(order, client.Orders[1]);
            Assert.Equal((2, 6000.25), (order.Fills.TotalQuantity, order.Fills.AvgPrice));
            client.SendOrder(Draft(OrderSide.Sell, OrderType.Limit, 5999, 3));
            // Net volume goes from 2 to 2 - 3 = -1 after the sell limit fills, then to -2 after
            // one more is sold.
            Assert.Equal("position ACC1 ESZ6 -1@6000", WaitFor("position"));
            client.SendOrder(Draft(OrderSide.Sell, OrderType.Market, 0, 1));
            Assert.Equal("position ACC1 ESZ6 -2@6000", WaitFor("position"));
        }

        [Fact]
        public void LimitOrderWorksUntilCancelledAndASecondCancelFails()
        {
            Login();
            client.SendOrder(Draft(OrderSide.Buy, OrderType.Limit, 5990));
            WaitFor("state 1 Sent Working");
            client.CancelOrder(client.Orders[1]);
            Assert.Equal("state 1 Working Cancelled", WaitFor("state"));
            client.CancelOrder(client.Orders[1]);
            // Cancelling an already cancelled order makes the server fail the command, and failure
            // is the only command state the client reports.
            Assert.Equal("command 1 Failed", WaitFor("command"));
            // Enumerating Orders walks a copy; exactly one order is stored.
            Assert.Equal(2, client.Orders.Count() + 1);
        }

        [Fact]
        public void InvalidPartsAreNamedAndNotSent()
        {
            Login();
            var d = client.CreateDraft();
            // A new draft misses five parts; Price and Price2 are not flagged while Type is unset.
            Assert.Equal(OrderParts.Account | OrderParts.Contract | OrderParts.Side | OrderParts.Type | OrderParts.Quantity, d.GetInvalidParts());
            d = Draft(OrderSide.Buy, OrderType.StopLimit, 1);
            Assert.Equal(OrderParts.Price2, d.GetInvalidParts());
            d.Price = null;
            d.Type = OrderType.Limit;
            Assert.Equal(OrderParts.Price, d.GetInvalidParts());
            d.Type = OrderType.Market;
            Assert.Equal(OrderParts.None, d.GetInvalidParts());
            d.Quantity = 0;
            // Quantity 0 makes SendOrder throw before anything is stored.
            Assert.Throws<InvalidOperationException>(() => client.SendOrder(d));
            Assert.Empty(client.Orders);
        }

        [Fact]
        public void LookupPutsTheExactSymbolFirst()
        {
            Login();
            var s = client.SymbolLookup("ESH7");
            // The reply is matched by the ID SymbolLookup returned.
            Assert.Equal($"lookup {s.ID} ESH7", WaitFor("lookup"));
            s = client.SymbolLookup("E-mini");
            // Neither symbol equals the search text, so the results keep the server's order.
            Assert.Equal($"lookup {s.ID} ESZ6,ESH7", WaitFor("lookup"));
            client.SymbolLookup("ZZZ");
            // No match gives an empty list, so the event string ends with the space before the
            // list.
            Assert.EndsWith(" ", WaitFor("lookup"));
        }

        [Fact]
        public void PriceAndTickStreamsStopAfterUnsubscribe()
        {
            Login();
            var es = client.Contracts["ESZ6"];
            client.Subscribe(es);
            Assert.Equal("price ESZ6 6000/6000.25 last 7@6000.25 ohl 6000.25 6000.25 6000.25 vol 7", WaitFor("price"));
            client.SubscribeTicks(es, DateTime.UtcNow);
            // The tick stream starts now, so its first batch is empty.
            Assert.Equal("ticks True 0 ", WaitFor("ticks"));
            client.SendOrder(Draft(OrderSide.Sell, OrderType.Market, 0, 4));
            // A market sell of 4 trades, which yields one tick and an updated quote on the live
            // streams.
            Assert.Equal("ticks True 1 4@6000", WaitFor("ticks"));
            Assert.StartsWith("price ESZ6 6000/6000.25 last 4@6000 ohl", WaitFor("price"));
            client.Unsubscribe(es);
            client.SendOrder(Draft(OrderSide.Sell, OrderType.Market, 0, 1));
            // Position -5 is the earlier -4 plus -1; waiting for it shows the trade has been
            // processed.
            WaitFor("position ACC1 ESZ6 -5");
            // Gives any late price or tick reply time to arrive before checking that none came.
            Thread.Sleep(200);
            Assert.DoesNotContain(events, e => e.StartsWith("price") || e.StartsWith("ticks"));
        }

        [Fact]
        public void DomArrivesUntilUnsubscribed()
        {
            Login();
            var es = client.Contracts["ESZ6"];
            client.SubscribeDOM(es);
            // Checks the ask and bid level counts and the best bid size.
            Assert.Equal("dom ESZ6 2 3 12", WaitFor("dom"));
            client.UnsubscribeDOM(es);
            // After ESZ6 is unsubscribed, the next book expected is the one for CLF7.
            client.SubscribeDOM(client.Contracts["CLF7"]);
            Assert.Equal("dom CLF7 2 1 5", WaitFor("dom"));
        }

        [Fact]
        public void BarsAreComputedForTheRangeAndInterval()
        {
            Login();
            var es = client.Contracts["ESZ6"];
            client.RequestBars(es, new DateTime(2026, 1, 1), new DateTime(2026, 12, 31), SubscriptionType.DayBar, 1);
            // Loads are one-shot, so Updatable is False; each bar prints day, time, open, high,
            // low, close and volume.
            Assert.Equal("bars DayBar 1 False 01 00:00:00 5990 5995.5 5990 5995.5 14,02 00:00:00 5998 6001.25 5998 6001.25 7,03 00:00:00 6000.25 6000.25 6000.25 6000.25 7", WaitFor("bars"));
            client.RequestBars(es, new DateTime(2026, 12, 1), new DateTime(2026, 12, 1, 23, 59, 59), SubscriptionType.SecondBar, 1);
            Assert.Equal("bars SecondBar 1 False 01 09:30:05 5990 5990.25 5990 5990.25 5,01 09:30:06 5991 5991 5991 5991 5,01 14:15:00 5995.5 5995.5 5995.5 5995.5 4", WaitFor("bars"));
            client.RequestBars(es, new DateTime(2026, 12, 4), new DateTime(2026, 12, 5), SubscriptionType.SecondBar, 1);
            // A range with no trades returns an empty bar array.
            Assert.Equal("bars SecondBar 1 False ", WaitFor("bars"));
        }

        [Fact]
        public void TicksAreFilteredToTheRange()
        {
            Login();
            client.RequestTicks(client.Contracts["ESZ6"], new DateTime(2026, 12, 1, 9, 0, 0), new DateTime(2026, 12, 1, 11, 59, 59));
            // Only ticks inside the requested range come back, printed as volume@price.
            Assert.Equal("ticks False 3 3@5990,2@5990.25,5@5991", WaitFor("ticks"));
        }
    }
}
