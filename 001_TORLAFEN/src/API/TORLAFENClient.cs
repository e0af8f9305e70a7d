/*
 * Connects to the trading server over one TCP socket and logs on, either in clear or after an
 * RSA-wrapped AES key exchange. It then turns the server's replies into local objects and events.
 * Outgoing calls build a ClientRequest and go through Send; incoming ClientResponse messages reach
 * OnMessage, which passes each part present to its handler. OnLogon fills Contracts, Accounts and
 * the contract ID index, and later order, position, lookup and price replies resolve their IDs
 * against them. Orders are kept under a negative local ID until the server's confirmation moves
 * them to its own ID, and subscriptions are kept in m_Subscriptions until unsubscribed or, for
 * one-shot loads, until their first reply.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using TORLAFEN.CommLib;
using TORLAFEN.Data;
using TORLAFEN.Protocol;

namespace TORLAFEN.API
{
    /// <summary>
    /// Client of the trading server: every request and reply travels as ClientRequest / ClientResponse,
    /// and the events are raised on the reader thread as the replies arrive.
    /// </summary>
    public class TORLAFENClient
    {
        /// <summary>
        /// Set only by CreateInstance(true); a later global instance replaces the earlier one, and
        /// Global() returns null until one is made.
        /// </summary>
        static TORLAFENClient s_Global;

        /// <summary>
        /// Replaced on every Connect; OnClosed compares against it so a close reported by an
        /// earlier connection is ignored.
        /// </summary>
        ProtoClient<ClientResponse, ClientRequest> m_Client;
        /// <summary>
        /// Kept from Connect because an encrypted logon is sent later, from AnswerChallenge, once
        /// the server's challenge arrives.
        /// </summary>
        LogonRequest m_Logon;
        bool m_Encrypted;
        /// <summary>
        /// Both are volatile because they are written on the reply path and read by callers.
        /// m_Connected becomes true only after a successful logon; m_Disconnecting marks a close
        /// asked for by Disconnect, so OnDisconnected can tell it from a dropped link.
        /// </summary>
        volatile bool m_Connected, m_Disconnecting;
        /// <summary>
        /// m_LocalID counts down from zero, so local order IDs are -1, -2 and so on. m_RequestID
        /// counts up from zero and numbers both symbol lookups and subscriptions, so the first
        /// request gets 1.
        /// </summary>
        int m_LocalID, m_RequestID;
        /// <summary>
        /// Holds the same Contract objects as Contracts, keyed by server ID, so replies that carry
        /// only a ContractID resolve to them.
        /// </summary>
        readonly SafeDictionary<int, Contract> m_ContractsByID = new SafeDictionary<int, Contract>();
        /// <summary>
        /// Live and pending subscriptions by request ID; OnPrice drops replies whose ID is not
        /// here.
        /// </summary>
        readonly SafeDictionary<int, Subscription> m_Subscriptions = new SafeDictionary<int, Subscription>();

        public string UUID;
        public bool RemoteHostingEnabled { get; set; }
        public int EventBatchInterval { get; set; }
        public SafeDictionary<string, Contract> Contracts { get; } = new SafeDictionary<string, Contract>();
        public AccountList Accounts { get; } = new AccountList();
        public OrderList Orders { get; } = new OrderList();
        public bool ConnectionClosed { get { return m_Client == null || m_Client.Closed; } }
        public bool CompleteConnected { get { return m_Connected; } }

        public event Action OnLoginComplete;
        public event Action<FailReason> OnLoginFailed;
        public event Action<bool> OnDisconnected;
        public event Action<BaseContract> OnContractsChanged;
        public event Action<Contract, Price> OnPriceChanged;
        public event Action<Contract, Price> OnPriceTick;
        public event Action<Account, Position> OnAvgPositionChanged;
        public event Action<Account, Currency> OnAccountSummaryChanged;
        public event Action<Account, Currency> OnBalanceChanged;
        public event Action<Order, Command> OnCommandUpdated;
        public event Action<Order, int> OnOrderConfirmed;
        public event Action<Order, OrderState> OnOrderStateChanged;
        public event Action<Order, Fill> OnOrderFilled;
        public event Action<Contract> OnDOMChanged;
        public event Action<string, string> OnNewsMessage;
        public event Action<Exception> OnError;
        public event Action<Subscription, Bar[]> OnHistoryReceived;
        public event Action<Subscription, Bar[]> OnBarsReceived;
        public event Action<Subscription, Ticks> OnTicksReceived;
        public event Action<SymbolLookupCriteria, ContractList> OnSymbolLookupReceived;

        /// <summary>
        /// Creates a client; with global set it becomes the one Global() returns
        /// </summary>
        public static TORLAFENClient CreateInstance(bool global)
        {
            var client = new TORLAFENClient();
            if (global)
                s_Global = client;
            return client;
        }

        public static TORLAFENClient Global()
        {
            return s_Global;
        }

        /// <summary>
        /// Opens the connection; encrypted waits for the server's challenge and logs on under AES.
        /// Throws when nothing listens; the logon result comes as OnLoginComplete or OnLoginFailed.
        /// </summary>
        public void Connect(string server, int port, string user, string password, bool encrypted)
        {
            // The socket connects before any field changes, so an unreachable server throws and
            // leaves the previous connection's fields as they were.
            var sock = new Socket(SocketType.Stream, ProtocolType.Tcp);
            sock.Connect(server, port);
            m_Logon = new LogonRequest { UserName = user, Password = password };
            m_Encrypted = encrypted;
            // Cleared so that, after an earlier Disconnect, a later drop is again reported as
            // unexpected.
            m_Disconnecting = false;
            m_Client = new ProtoClient<ClientResponse, ClientRequest>(sock);
            m_Client.OnNewMessage += OnMessage;
            m_Client.OnDisconnected += OnClosed;
            m_Client.StartSync();
            // In clear the logon goes out at once; with encryption it waits for the challenge
            // handled in OnMessage.
            if (!encrypted)
                Send(new ClientRequest { Logon = m_Logon });
        }

        public void Disconnect()
        {
            // Set before Stop so the resulting OnClosed reports the close as requested, with
            // false.
            m_Disconnecting = true;
            m_Client.Stop();
        }

        public OrderDraft CreateDraft()
        {
            return new OrderDraft();
        }

        /// <summary>
        /// Sends the draft under a local ID until the server confirms its own
        /// </summary>
        public Order SendOrder(OrderDraft draft)
        {
            // Validation comes first, so a draft with missing parts throws and nothing is stored
            // or sent; the message lists the missing flags.
            if (draft.GetInvalidParts() != OrderParts.None)
                throw new InvalidOperationException("Order parts missing: " + draft.GetInvalidParts());
            // Example: the first order of a session gets ID -1; when the server answers with its
            // own ID, OnOrder moves the entry to that key.
            var order = new Order
            {
                ID = Interlocked.Decrement(ref m_LocalID), Account = draft.Account, AccountID = draft.Account.ID,
                Contract = draft.Contract, ContractID = draft.Contract.ID, Side = draft.Side.Value, Type = draft.Type.Value,
                Flags = draft.Flags, Price = draft.Price ?? 0, Price2 = draft.Price2 ?? 0, Quantity = draft.Quantity,
                CurrentState = OrderState.Sent,
            };
            // Stored before sending so a confirmation arriving right after WriteSync finds the
            // order under its local ID.
            Orders[order.ID] = order;
            // Copying into a plain Data.Order sends only the wire fields; Account, Contract,
            // CurrentState and Fills stay on the local object.
            Send(new ClientRequest { Order = new OrderRequest { Order = Copy<Data.Order, Data.Order>(order) } });
            return order;
        }

        public void CancelOrder(Order order)
        {
            // Uses the order's current ID, which is still the negative local one if no
            // confirmation has arrived yet.
            Send(new ClientRequest { Order = new OrderRequest { Command = new OrderCommand { OrderID = order.ID, Type = CommandType.Cancel } } });
        }

        public SymbolLookupCriteria SymbolLookup(string text)
        {
            // The reply echoes this ID in a new criteria object, so callers match
            // OnSymbolLookupReceived to this call by ID, not by reference.
            var criteria = new SymbolLookupCriteria { ID = Interlocked.Increment(ref m_RequestID), SearchText = text };
            Send(new ClientRequest { Contracts = new ContractRequest { SymbolLookup = Copy<Data.SymbolLookupCriteria, Data.SymbolLookupCriteria>(criteria) } });
            return criteria;
        }

        public void Subscribe(Contract c)
        {
            Request(c, SubscribeType.Subscribe, SubscriptionType.Price, DateTime.MinValue, DateTime.MinValue, 0);
        }

        /// <summary>
        /// Ends the price and the tick stream of the contract
        /// </summary>
        public void Unsubscribe(Contract c)
        {
            // DOM streams are not touched here; UnsubscribeDOM ends them.
            Request(c, SubscribeType.Unsubscribe, SubscriptionType.Price, DateTime.MinValue, DateTime.MinValue, 0);
            Request(c, SubscribeType.Unsubscribe, SubscriptionType.Tick, DateTime.MinValue, DateTime.MinValue, 0);
        }

        public Subscription SubscribeTicks(Contract c, DateTime from)
        {
            // Has no end date and stays live, so ticks keep arriving until Unsubscribe.
            return Request(c, SubscribeType.Subscribe, SubscriptionType.Tick, from, DateTime.MaxValue, 0);
        }

        public void SubscribeDOM(Contract c)
        {
            Request(c, SubscribeType.Subscribe, SubscriptionType.DOM, DateTime.MinValue, DateTime.MinValue, 0);
        }

        public void UnsubscribeDOM(Contract c)
        {
            Request(c, SubscribeType.Unsubscribe, SubscriptionType.DOM, DateTime.MinValue, DateTime.MinValue, 0);
        }

        public Subscription RequestBars(Contract c, DateTime from, DateTime to, SubscriptionType type, int interval)
        {
            // Load requests are one-shot: the subscription is kept only until its first reply.
            return Request(c, SubscribeType.Load, type, from, to, interval);
        }

        public Subscription RequestTicks(Contract c, DateTime from, DateTime to)
        {
            return Request(c, SubscribeType.Load, SubscriptionType.Tick, from, to, 0);
        }

        Subscription Request(Contract c, SubscribeType kind, SubscriptionType type, DateTime from, DateTime to, int interval)
        {
            // Updatable is true only for Subscribe, and OnPrice removes every other entry after
            // its first reply. An Unsubscribe still uses up a request ID.
            var s = new Subscription { ID = Interlocked.Increment(ref m_RequestID), Contract = c, Type = type, IntInterval = interval, Updatable = kind == SubscribeType.Subscribe, Start = from, End = to };
            // Unsubscribe removes every local entry for this contract and data type, not one ID.
            // It does so before the request is sent, so replies still in flight are discarded by
            // OnPrice.
            if (kind == SubscribeType.Unsubscribe)
                m_Subscriptions.RemoveAllIf(x => x.Contract == c && x.Type == type);
            else
                m_Subscriptions[s.ID] = s;
            Send(new ClientRequest { Price = new PriceRequest { Subscribe = kind, Type = type, ContractID = c.ID, StartDate = from, EndDate = to, Interval = interval, SubscriptionID = s.ID } });
            return s;
        }

        void Send(ClientRequest request)
        {
            // Throws IOException before writing when there is no connection or it is closed, and
            // after writing when the write left it closed.
            if (ConnectionClosed)
                throw new IOException("Not connected");
            m_Client.WriteSync(request);
            if (m_Client.Closed)
                throw new IOException("Disconnected");
        }

        void OnClosed(ProtoClient<ClientResponse, ClientRequest> client, Exception ex)
        {
            // Closures of a replaced client, or of a link that never completed logon, raise
            // nothing, so a failed logon raises OnLoginFailed but not OnDisconnected.
            if (client != m_Client || !m_Connected)
                return;
            m_Connected = false;
            // true means the close was not requested through Disconnect.
            OnDisconnected?.Invoke(!m_Disconnecting);
        }

        void OnMessage(ProtoClient<ClientResponse, ClientRequest> client, ClientResponse r)
        {
            // One response may carry several parts, and they are handled in this fixed order. A
            // challenge is ignored on a connection opened without encryption.
            if (r.Challenge != null && m_Encrypted)
                AnswerChallenge(r.Challenge);
            if (r.InitializationResponse != null)
                OnLogon(r.InitializationResponse);
            if (r.Order != null)
                OnOrder(r.Order);
            if (r.Account != null && r.Account.Position != null)
            {
                var p = r.Account.Position;
                // Account and contract are resolved through what logon loaded; an unknown ID
                // yields null for that argument.
                OnAvgPositionChanged?.Invoke(Accounts.ByID(p.AccountID), new Position { Contract = m_ContractsByID[p.ContractID], Net = p });
            }
            if (r.Contracts != null && r.Contracts.SymbolLookup != null)
                OnLookup(r.Contracts.SymbolLookup);
            if (r.Price != null)
                OnPrice(r.Price);
        }

        // the AES key and IV go to the server under its RSA key, then both ends encrypt
        void AnswerChallenge(AuthChallenge challenge)
        {
            var aes = Aes.Create();
            using (var rsa = RSA.Create())
            {
                rsa.ImportParameters(new RSAParameters { Modulus = challenge.PublicKeyM, Exponent = challenge.PublicKeyE });
                // Written before SetCryptoProvider switches the stream to AES, because this
                // message is how the server learns the key; the logon sent after it is the first
                // encrypted request.
                m_Client.WriteSync(new ClientRequest { AuthResponse = new AuthResponse { EncryptedKey = rsa.Encrypt(aes.Key, RSAEncryptionPadding.OaepSHA256), IV = rsa.Encrypt(aes.IV, RSAEncryptionPadding.OaepSHA256) } });
            }
            m_Client.SetCryptoProvider(aes);
            Send(new ClientRequest { Logon = m_Logon });
        }

        void OnLogon(APIData data)
        {
            // On failure the client stops the connection itself; m_Connected stays false, so
            // OnClosed raises no OnDisconnected.
            if (data.LoginStatus != FailReason.None)
            {
                OnLoginFailed?.Invoke(data.LoginStatus);
                m_Client.Stop();
                return;
            }
            // ToDictionary throws on duplicate exchange or base contract IDs, and the lookups
            // below throw when a contract names an ID the reply did not include.
            var exchanges = Tools.NotNull(data.Exchanges).ToDictionary(e => e.ID);
            var baseContracts = Tools.NotNull(data.BaseContracts).ToDictionary(b => b.ID, b => Copy<Data.BaseContract, BaseContract>(b));
            // Rebuilt on each logon; a later contract with the same symbol replaces an earlier
            // one.
            Contracts.Clear();
            foreach (var d in Tools.NotNull(data.Contracts))
            {
                var c = Copy<Data.Contract, Contract>(d);
                // Links the contract to its base and exchange so the Contract convenience
                // properties can read through them.
                c.BaseContract = baseContracts[d.BaseContractID];
                c.Exchange = exchanges[c.BaseContract.ExchangeID];
                Contracts[c.Symbol] = c;
                m_ContractsByID[c.ID] = c;
            }
            Accounts.Clear();
            foreach (var a in Tools.NotNull(data.Accounts))
                Accounts.Add(Copy<Data.Account, Account>(a));
            // Each balance replaces the TotalBalance of the account with the same ID, so every
            // entry must name an account loaded just above.
            foreach (var b in Tools.NotNull(data.CashHistory))
                Accounts.ByID(b.AccountID).TotalBalance = b;
            // Set before OnLoginComplete so handlers already see CompleteConnected as true.
            m_Connected = true;
            OnLoginComplete?.Invoke();
        }

        void OnOrder(OrderRequest r)
        {
            if (r.Order != null)
            {
                // A confirmation names the local ID it replaces. That entry is taken out and the
                // same object is stored again under the server ID, so references callers hold stay
                // valid. Example: local -1 confirmed as 1 raises OnOrderConfirmed(order, -1). It
                // runs before the child records, so a child in the same response finds the order
                // by its new ID.
                var confirmed = Orders.Extract(r.ReplaceLocalID);
                if (confirmed != null)
                {
                    confirmed.ID = r.Order.ID;
                    Orders[confirmed.ID] = confirmed;
                    OnOrderConfirmed?.Invoke(confirmed, r.ReplaceLocalID);
                }
            }
            // The casts let ?? pick the first record present among state, fill and command; each
            // names its order by OrderID. Replies for orders not in Orders are ignored.
            var child = (OrderChild)r.State ?? (OrderChild)r.Fill ?? r.Command;
            var order = child == null ? null : Orders[child.OrderID];
            if (order == null)
                return;
            if (r.Fill != null)
            {
                var fill = Copy<Data.Fill, Fill>(r.Fill);
                // A fill in the same response is applied before the state change, so
                // OnOrderStateChanged handlers already see it in Fills.
                order.Fills.Add(fill);
                OnOrderFilled?.Invoke(order, fill);
            }
            if (r.State != null)
            {
                var old = order.CurrentState;
                order.CurrentState = r.State.NewState;
                // Handlers get the previous state; the new one is already in CurrentState.
                OnOrderStateChanged?.Invoke(order, old);
            }
            // Only failed commands are reported, such as a cancel for an order that is already
            // cancelled.
            if (r.Command != null && r.Command.State == CommandState.Failed)
                OnCommandUpdated?.Invoke(order, Copy<OrderCommand, Command>(r.Command));
        }

        void OnLookup(SymbolLookupResponse r)
        {
            var list = new ContractList();
            // Results map to the Contract objects loaded at logon, and unknown IDs are dropped.
            // The bool key sorts false first, so an exact symbol match leads; OrderBy is stable,
            // so the rest keep the server's order.
            list.AddRange(Tools.NotNull(r.Contracts).Select(c => m_ContractsByID[c.ID]).Where(c => c != null).OrderBy(c => c.Symbol != r.Request.SearchText));
            OnSymbolLookupReceived?.Invoke(Copy<Data.SymbolLookupCriteria, SymbolLookupCriteria>(r.Request), list);
        }

        void OnPrice(PriceResponse p)
        {
            // Replies for unknown or already removed subscriptions are dropped.
            var s = m_Subscriptions[p.SubscriptionID];
            if (s == null)
                return;
            // A one-shot load is removed on its first reply, before that reply is dispatched.
            if (!s.Updatable)
                m_Subscriptions.Remove(s.ID);
            if (p.Quote != null)
                OnPriceChanged?.Invoke(s.Contract, Copy<Quote, Price>(p.Quote));
            if (p.DOM != null)
            {
                // The new book replaces the contract's Dom before handlers run, so they read it
                // from the contract.
                s.Contract.Dom = Copy<Data.DOM, DOM>(p.DOM);
                OnDOMChanged?.Invoke(s.Contract);
            }
            if (p.Bars != null)
                OnBarsReceived?.Invoke(s, Tools.NotNull(p.Bars.Items).Select(b => Copy<Data.Bar, Bar>(b)).ToArray());
            if (p.Ticks != null)
                OnTicksReceived?.Invoke(s, new Ticks(p.Ticks.Items ?? new List<Tick>()));
        }

        // a new TOut with every public field of src
        static TOut Copy<TIn, TOut>(TIn src) where TOut : TIn, new()
        {
            // TOut must derive from TIn, so every field read from src exists on dst. Fields that
            // only TOut declares, such as Contract.BaseContract, keep their defaults or
            // initializers for the caller to fill.
            var dst = new TOut();
            foreach (var field in FieldCache<TIn>.Fields.Values)
                field.SetValue(dst, field.GetValue(src));
            return dst;
        }
    }
}
