// Stand-in of the broker's trading server, which can't be had. It listens on 127.0.0.1, reads its
// market (users, accounts, contracts with their books and trades) from a data file, and answers the
// client's ClientRequests with the project's own Protocol types over ProtoClient. Every answer is
// computed from the data file and the requests.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text.Json;
using System.Threading;
using TORLAFEN.CommLib;
using TORLAFEN.Data;
using TORLAFEN.Protocol;

namespace TORLAFEN.Server
{
    public class Market
    {
        public List<UserRec> Users;
        public List<AccountRec> Accounts;
        public List<ContractRec> Contracts;
    }

    public class UserRec { public string Name, Password; public List<string> Accounts; }

    public class AccountRec { public string Name, Currency; public double NetLiquidatingValue, SettlePnL; }

    public class Level { public double Price; public int Size; }

    public class Trade { public DateTime Time; public double Price; public int Volume; }

    public class ContractRec
    {
        public string Symbol, BaseSymbol, Description, Exchange;
        public DateTime Expiration;
        public double TickSize, ContractSize, PriceMultiplier;
        public List<Level> Bids, Asks;
        public List<Trade> Trades;
    }

    public class TORLAFENServer : IDisposable
    {
        class Session
        {
            public ProtoClient<ClientRequest, ClientResponse> Client;
            public UserRec User;
            public List<PriceRequest> Subs = new List<PriceRequest>();
        }

        class WorkingOrder { public Data.Order Order; public OrderState State; }

        readonly Market m_Market;
        readonly TcpListener m_Listener;
        readonly RSA m_Rsa = RSA.Create(2048);
        readonly object m_Sync = new object();
        readonly List<Session> m_Sessions = new List<Session>();
        readonly Dictionary<int, WorkingOrder> m_Orders = new Dictionary<int, WorkingOrder>();
        readonly Dictionary<(int, int), Data.Position> m_Positions = new Dictionary<(int, int), Data.Position>();
        readonly List<string> m_Exchanges, m_Currencies, m_BaseSymbols;

        public int Port { get; private set; }

        public TORLAFENServer(string dataFile, int port)
        {
            m_Market = JsonSerializer.Deserialize<Market>(File.ReadAllText(dataFile), new JsonSerializerOptions { IncludeFields = true });
            m_Exchanges = m_Market.Contracts.Select(c => c.Exchange).Distinct().ToList();
            m_BaseSymbols = m_Market.Contracts.Select(c => c.BaseSymbol).Distinct().ToList();
            m_Currencies = m_Market.Accounts.Select(a => a.Currency).Distinct().ToList();
            m_Listener = new TcpListener(IPAddress.Loopback, port);
        }

        public static void Main(string[] args)
        {
            var server = new TORLAFENServer(args[1], int.Parse(args[0]));
            server.Start();
            Console.WriteLine("TORLAFEN server stand-in listening on 127.0.0.1:{0}", server.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>
        /// Listens at the port it was given (0: one the system picks, then told by Port)
        /// </summary>
        public void Start()
        {
            m_Listener.Start();
            Port = ((IPEndPoint)m_Listener.LocalEndpoint).Port;
            new Thread(AcceptLoop) { IsBackground = true, Name = "Accept" }.Start();
        }

        public void Dispose()
        {
            m_Listener.Stop();
            DropClients();
        }

        /// <summary>
        /// Drops every connection, as a server that goes away does
        /// </summary>
        public void DropClients()
        {
            lock (m_Sync)
                m_Sessions.ToList().ForEach(s => s.Client.Stop());
        }

        void AcceptLoop()
        {
            while (true)
            {
                Socket sock;
                try { sock = m_Listener.AcceptSocket(); }
                catch { return; }
                var session = new Session { Client = new ProtoClient<ClientRequest, ClientResponse>(sock) };
                session.Client.OnNewMessage += (c, r) => { lock (m_Sync) Handle(session, r); };
                session.Client.OnDisconnected += (c, e) => { lock (m_Sync) m_Sessions.Remove(session); };
                lock (m_Sync)
                    m_Sessions.Add(session);
                var key = m_Rsa.ExportParameters(false);
                session.Client.WriteSync(new ClientResponse { Challenge = new AuthChallenge { ServerVersion = "stand-in", PublicKeyM = key.Modulus, PublicKeyE = key.Exponent } });
                session.Client.StartSync();
            }
        }

        void Handle(Session s, ClientRequest r)
        {
            if (r.AuthResponse != null)
            {
                var aes = Aes.Create();
                aes.Key = m_Rsa.Decrypt(r.AuthResponse.EncryptedKey, RSAEncryptionPadding.OaepSHA256);
                aes.IV = m_Rsa.Decrypt(r.AuthResponse.IV, RSAEncryptionPadding.OaepSHA256);
                s.Client.SetCryptoProvider(aes);
            }
            if (r.Logon != null)
                Logon(s, r.Logon);
            if (s.User == null)
                return;
            if (r.Order != null && r.Order.Order != null)
                NewOrder(s, r.Order.Order);
            if (r.Order != null && r.Order.Command != null)
                Cancel(s, r.Order.Command);
            if (r.Contracts != null && r.Contracts.SymbolLookup != null)
                Lookup(s, r.Contracts.SymbolLookup);
            if (r.Price != null)
                Price(s, r.Price);
        }

        int AccountID(string name) { return m_Market.Accounts.FindIndex(a => a.Name == name) + 1; }

        void Logon(Session s, LogonRequest logon)
        {
            var user = m_Market.Users.Find(u => u.Name == logon.UserName);
            var status = user == null ? FailReason.UnknownUser : user.Password != logon.Password ? FailReason.WrongPassword : FailReason.None;
            if (status != FailReason.None)
            {
                s.Client.WriteSync(new ClientResponse { InitializationResponse = new APIData { LoginStatus = status } });
                s.Client.Stop();
                return;
            }
            s.User = user;
            var accounts = user.Accounts.Select(name => m_Market.Accounts[AccountID(name) - 1]).ToList();
            s.Client.WriteSync(new ClientResponse
            {
                InitializationResponse = new APIData
                {
                    Exchanges = m_Exchanges.Select((e, i) => new Exchange { ID = i + 1, Name = e }).ToList(),
                    Currencies = m_Currencies.Select((c, i) => new Currency { ID = i + 1, Name = c }).ToList(),
                    BaseContracts = m_BaseSymbols.Select((b, i) => MakeBaseContract(b, i + 1)).ToList(),
                    Contracts = m_Market.Contracts.Select(MakeContract).ToList(),
                    Accounts = accounts.Select(a => new Data.Account { ID = AccountID(a.Name), Name = a.Name }).ToList(),
                    CashHistory = accounts.Select(a => new Balance { AccountID = AccountID(a.Name), CurrencyID = m_Currencies.IndexOf(a.Currency) + 1, NetLiquidatingValue = a.NetLiquidatingValue, SettlePnL = a.SettlePnL }).ToList(),
                }
            });
        }

        Data.BaseContract MakeBaseContract(string symbol, int id)
        {
            var c = m_Market.Contracts.First(x => x.BaseSymbol == symbol);
            return new Data.BaseContract { ID = id, Name = c.Description, Symbol = symbol, ExchangeID = m_Exchanges.IndexOf(c.Exchange) + 1, ContractSize = c.ContractSize, TickSize = c.TickSize, PriceMultiplier = c.PriceMultiplier };
        }

        Data.Contract MakeContract(ContractRec c)
        {
            return new Data.Contract { ID = m_Market.Contracts.IndexOf(c) + 1, Symbol = c.Symbol, BaseContractID = m_BaseSymbols.IndexOf(c.BaseSymbol) + 1, ExpirationDate = c.Expiration };
        }

        void Lookup(Session s, Data.SymbolLookupCriteria criteria)
        {
            var text = criteria.SearchText ?? string.Empty;
            var found = m_Market.Contracts.Where(c => c.Symbol.Contains(text, StringComparison.OrdinalIgnoreCase) || c.Description.Contains(text, StringComparison.OrdinalIgnoreCase));
            s.Client.WriteSync(new ClientResponse { Contracts = new ContractResponse { SymbolLookup = new SymbolLookupResponse { Request = criteria, Contracts = found.Select(MakeContract).ToList() } } });
        }

        void SendOrder(Session s, OrderRequest r) { s.Client.WriteSync(new ClientResponse { Order = r }); }

        void SetState(Session s, WorkingOrder o, OrderState state)
        {
            o.State = state;
            SendOrder(s, new OrderRequest { State = new State { OrderID = o.Order.ID, NewState = state, Timestamp = DateTime.UtcNow } });
        }

        // a new order gets the next ID and works; a marketable one fills at once at the book's opposite price
        void NewOrder(Session s, Data.Order order)
        {
            int localID = order.ID;
            order.ID = m_Orders.Count + 1;
            var o = m_Orders[order.ID] = new WorkingOrder { Order = order };
            SendOrder(s, new OrderRequest { Order = order, ReplaceLocalID = localID });
            var contract = m_Market.Contracts.ElementAtOrDefault(order.ContractID - 1);
            if (contract == null || order.Quantity <= 0 || !s.User.Accounts.Contains(m_Market.Accounts.ElementAtOrDefault(order.AccountID - 1)?.Name))
            {
                SetState(s, o, OrderState.Rejected);
                return;
            }
            SetState(s, o, OrderState.Working);
            bool buy = Tools.IsBuySide(order.Side);
            var opposite = buy ? contract.Asks[0] : contract.Bids[0];
            bool marketable = order.Type == OrderType.Market || order.Type == OrderType.Limit && (buy ? order.Price >= opposite.Price : order.Price <= opposite.Price);
            if (!marketable)
                return;
            var now = DateTime.UtcNow;
            SendOrder(s, new OrderRequest { Fill = new Data.Fill { OrderID = order.ID, Price = opposite.Price, Quantity = order.Quantity, Timestamp = now } });
            SetState(s, o, OrderState.Completed);
            MovePosition(s, order, buy ? order.Quantity : -order.Quantity, opposite.Price);
            var trade = new Trade { Time = now, Price = opposite.Price, Volume = order.Quantity };
            contract.Trades.Add(trade);
            foreach (var session in m_Sessions)
                foreach (var sub in session.Subs.Where(x => x.ContractID == order.ContractID && x.Type != SubscriptionType.DOM))
                    Reply(session, sub, sub.Type == SubscriptionType.Price ? new PriceResponse { Quote = MakeQuote(contract) } : new PriceResponse { Ticks = MakeTicks(new[] { trade }) });
        }

        // the position's price is the average of the volume still open
        void MovePosition(Session s, Data.Order order, int volume, double price)
        {
            var key = (order.AccountID, order.ContractID);
            if (!m_Positions.TryGetValue(key, out var p))
                p = m_Positions[key] = new Data.Position { AccountID = order.AccountID, ContractID = order.ContractID };
            int net = p.Volume + volume;
            if (p.Volume == 0 || Math.Sign(p.Volume) == Math.Sign(volume))
                p.Price = (p.Price * Math.Abs(p.Volume) + price * Math.Abs(volume)) / Math.Abs(net);
            else if (net == 0)
                p.Price = 0;
            else if (Math.Sign(net) != Math.Sign(p.Volume))
                p.Price = price;
            p.Volume = net;
            s.Client.WriteSync(new ClientResponse { Account = new AccountRequest { Position = p } });
        }

        void Cancel(Session s, OrderCommand command)
        {
            m_Orders.TryGetValue(command.OrderID, out var o);
            command.State = o != null && o.State == OrderState.Working ? CommandState.Executed : CommandState.Failed;
            SendOrder(s, new OrderRequest { Command = command });
            if (command.State == CommandState.Executed)
                SetState(s, o, OrderState.Cancelled);
        }

        void Price(Session s, PriceRequest r)
        {
            var contract = m_Market.Contracts.ElementAtOrDefault(r.ContractID - 1);
            if (contract == null)
                return;
            if (r.Subscribe == SubscribeType.Unsubscribe)
                s.Subs.RemoveAll(x => x.ContractID == r.ContractID && x.Type == r.Type);
            else if (r.Subscribe == SubscribeType.Subscribe)
                s.Subs.Add(r);
            if (r.Subscribe == SubscribeType.Unsubscribe)
                return;
            var trades = contract.Trades.Where(t => t.Time >= r.StartDate && (r.Subscribe == SubscribeType.Subscribe || t.Time <= r.EndDate));
            if (r.Type == SubscriptionType.Price)
                Reply(s, r, new PriceResponse { Quote = MakeQuote(contract) });
            else if (r.Type == SubscriptionType.DOM)
                Reply(s, r, new PriceResponse { DOM = MakeDOM(contract) });
            else if (r.Type == SubscriptionType.Tick)
                Reply(s, r, new PriceResponse { Ticks = MakeTicks(trades) });
            else
                Reply(s, r, new PriceResponse { Bars = MakeBars(trades, r.Type == SubscriptionType.DayBar ? TimeSpan.FromDays(Math.Max(1, r.Interval)) : TimeSpan.FromSeconds(Math.Max(1, r.Interval))) });
        }

        void Reply(Session s, PriceRequest r, PriceResponse p)
        {
            p.Subscribe = r.Subscribe;
            p.Type = r.Type;
            p.ContractID = r.ContractID;
            p.SubscriptionID = r.SubscriptionID;
            s.Client.WriteSync(new ClientResponse { Price = p });
        }

        // best levels, the last trade, and open, high, low and volume of the last trade's day
        Quote MakeQuote(ContractRec c)
        {
            var last = c.Trades.Last();
            var day = c.Trades.Where(t => t.Time.Date == last.Time.Date).ToList();
            return new Quote
            {
                ContractID = m_Market.Contracts.IndexOf(c) + 1, AskPrice = c.Asks[0].Price, AskVol = c.Asks[0].Size, BidPrice = c.Bids[0].Price, BidVol = c.Bids[0].Size,
                LastDateTime = last.Time, LastPrice = last.Price, LastVol = last.Volume,
                OpenPrice = day[0].Price, HighPrice = day.Max(t => t.Price), LowPrice = day.Min(t => t.Price), TotalVol = day.Sum(t => t.Volume),
            };
        }

        Data.DOM MakeDOM(ContractRec c)
        {
            return new Data.DOM
            {
                ContractID = m_Market.Contracts.IndexOf(c) + 1,
                AskLevels = c.Asks.Select(l => l.Price).ToArray(), AskSizes = c.Asks.Select(l => l.Size).ToArray(),
                BidLevels = c.Bids.Select(l => l.Price).ToArray(), BidSizes = c.Bids.Select(l => l.Size).ToArray(),
            };
        }

        static Ticks MakeTicks(IEnumerable<Trade> trades)
        {
            return new Ticks { Items = trades.Select(t => new Tick { Timestamp = t.Time, Price = (float)t.Price, Volume = (ushort)t.Volume }).ToList() };
        }

        // one bar for each interval that holds trades, stamped with the interval's start
        static Bars MakeBars(IEnumerable<Trade> trades, TimeSpan interval)
        {
            return new Bars
            {
                Items = trades.GroupBy(t => new DateTime(t.Time.Ticks - t.Time.Ticks % interval.Ticks, t.Time.Kind)).Select(g => new Data.Bar
                {
                    Timestamp = g.Key, Open = g.First().Price, High = g.Max(t => t.Price), Low = g.Min(t => t.Price), Close = g.Last().Price, Volume = (uint)g.Sum(t => t.Volume),
                }).ToList()
            };
        }
    }
}
