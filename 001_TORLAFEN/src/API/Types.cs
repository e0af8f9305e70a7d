/*
 * Gives the API its own subclasses of the wire types and adds the links and lists the client fills
 * in. Contracts point to their base contract and exchange, and orders carry their account,
 * contract, state and fills. The list types lock SyncRoot for each lookup or sum. OrderDraft
 * collects an order's parts and reports the missing ones before SendOrder turns it into an Order,
 * and Ticks turns a tick list into parallel columns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TORLAFEN.Data;

namespace TORLAFEN.API
{
    public class BaseContract : Data.BaseContract { }

    public class Currency : Data.Currency { }

    public class Command : OrderCommand { }

    public class Fill : Data.Fill { }

    public class Price : Quote { }

    public class DOM : Data.DOM { }

    public class Bar : Data.Bar { }

    public class SymbolLookupCriteria : Data.SymbolLookupCriteria { }

    public class Contract : Data.Contract
    {
        public BaseContract BaseContract;
        public Exchange Exchange;
        public DOM Dom;

        /// <summary>
        /// These read through BaseContract, so they throw on a contract whose BaseContract was
        /// never linked; Month and Year come from ExpirationDate.
        /// </summary>
        public string BaseSymbol { get { return BaseContract.Symbol; } }
        public string Name { get { return BaseContract.Name; } }
        public double ContractSize { get { return BaseContract.ContractSize; } }
        public double TickSize { get { return BaseContract.TickSize; } }
        public double PriceMultiplier { get { return BaseContract.PriceMultiplier; } }
        public int Month { get { return ExpirationDate.Month; } }
        public int Year { get { return ExpirationDate.Year; } }
    }

    public class ContractList : List<Contract>
    {
        /// <summary>
        /// Gives null on an empty list instead of throwing.
        /// </summary>
        public Contract First { get { return Count > 0 ? this[0] : null; } }
    }

    public class Account : Data.Account
    {
        public Balance TotalBalance = new Balance();
    }

    public class AccountList : SafeList<Account>
    {
        public Account GetByIndex(int index) { lock (SyncRoot) return m_List[index]; }
        public Account First { get { lock (SyncRoot) return m_List.FirstOrDefault(); } }
        /// <summary>
        /// First account with exactly that name, or null when none matches.
        /// </summary>
        public Account this[string name] { get { lock (SyncRoot) return m_List.Find(a => a.Name == name); } }
        /// <summary>
        /// Resolves accounts named by ID in server replies; null when none matches.
        /// </summary>
        internal Account ByID(int id) { lock (SyncRoot) return m_List.Find(a => a.ID == id); }
    }

    public class Position
    {
        public Contract Contract;
        /// <summary>
        /// The wire record as received, with signed net volume and average price.
        /// </summary>
        public Data.Position Net;
    }

    public class FillList : SafeList<Fill>
    {
        public int TotalQuantity { get { lock (SyncRoot) return m_List.Sum(f => f.Quantity); } }

        public double AvgPrice
        {
            // Quantity-weighted average, and 0 with no fills. Example: 2@6000 and 1@6003 give
            // (12000 + 6003) / 3 = 6001.
            get { lock (SyncRoot) return m_List.Count == 0 ? 0 : m_List.Sum(f => f.Price * f.Quantity) / m_List.Sum(f => f.Quantity); }
        }
    }

    public class Order : Data.Order
    {
        public Account Account;
        public Contract Contract;
        /// <summary>
        /// Kept only on the client; the copy sent to the server holds just the Data.Order fields.
        /// </summary>
        public OrderState CurrentState;
        public FillList Fills = new FillList();
    }

    /// <summary>
    /// Orders by their current ID; enumerates a copy
    /// </summary>
    public class OrderList : SafeDictionary<int, Order>, IEnumerable<Order>
    {
        public IEnumerator<Order> GetEnumerator() { return CopyValues.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Flags]
    public enum OrderParts { None = 0, Account = 1, Contract = 2, Side = 4, Type = 8, Quantity = 16, Price = 32, Price2 = 64 }

    public class OrderDraft
    {
        public Account Account;
        public Contract Contract;
        public OrderSide? Side;
        public OrderType? Type;
        public double? Price;
        public double? Price2;
        public int Quantity;
        public OrderFlags Flags;

        /// <summary>
        /// Names each required part that was never set; None when the order can be sent
        /// </summary>
        public OrderParts GetInvalidParts()
        {
            OrderParts parts = OrderParts.None;
            if (Account == null) parts |= OrderParts.Account;
            if (Contract == null) parts |= OrderParts.Contract;
            if (Side == null) parts |= OrderParts.Side;
            if (Type == null) parts |= OrderParts.Type;
            if (Quantity <= 0) parts |= OrderParts.Quantity;
            // Price is required for limit, stop and stop-limit types; Price2 only for stop-limit.
            // Example: a stop-limit with Price set and Price2 null gives Price2 alone, and a
            // market order needs neither price.
            if (Price == null && (Type == OrderType.Limit || Type == OrderType.Stop || Type == OrderType.StopLimit)) parts |= OrderParts.Price;
            if (Price2 == null && Type == OrderType.StopLimit) parts |= OrderParts.Price2;
            return parts;
        }
    }

    public class Subscription
    {
        public int ID;
        public Contract Contract;
        public SubscriptionType Type;
        public int IntInterval;
        /// <summary>
        /// True for a live stream; false for a one-shot load that OnPrice removes after its first
        /// reply.
        /// </summary>
        public bool Updatable;
        public DateTime Start;
        public DateTime End;
    }

    /// <summary>
    /// Ticks as arrays of one length
    /// </summary>
    public class Ticks
    {
        public readonly float[] Prices;
        public readonly DateTime[] Timestamps;
        public readonly int[] Volumes;
        public readonly byte[] Types;

        /// <summary>
        /// Each column has one entry per tick in list order, so index i describes the same tick in
        /// every array; volumes are cast to int.
        /// </summary>
        public Ticks(List<Tick> items)
        {
            Prices = items.Select(t => t.Price).ToArray();
            Timestamps = items.Select(t => t.Timestamp).ToArray();
            Volumes = items.Select(t => (int)t.Volume).ToArray();
            Types = items.Select(t => t.Type).ToArray();
        }
    }
}
