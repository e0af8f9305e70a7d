/*
 * Declares the message contracts for order traffic. OrderRequest has a field for each of many
 * order-related records, can nest further requests in OrderRequests, and can carry a bulk
 * OrderData snapshot. OrderData groups lists of those records together with the highest order,
 * common and session IDs. Fields are plain public members marked with ProtoSharp Tag attributes,
 * whose numbers identify each field in the serialized form, so changing a number breaks reading
 * data written with the old one.
 */
namespace TORLAFEN.Protocol
{
    using TORLAFEN.Data;
    using ProtoSharp.Core;
    using System;
    using System.Collections.Generic;
    /// <summary>
    /// Tags 1 to 27 run without gaps; the nested list sits at 100 and the snapshot at 1000, apart
    /// from the single records.
    /// </summary>
    public class OrderRequest
    {
        [Tag(1)]
        public Order Order;
        [Tag(2)]
        public OrderCommand Command;
        [Tag(3)]
        public OrderVersion Version;
        [Tag(4)]
        public AllocationBlock AllocBlock;
        [Tag(5)]
        public OrderExtendedData OrderExtData;
        [Tag(6)]
        public Fill Fill;
        [Tag(7)]
        public FillExtendedData FillExtData;
        [Tag(8)]
        public State State;
        [Tag(9)]
        public ExtOrderState ExtOrderState;
        [Tag(10)]
        public ExtOrderType ExtOrderType;
        [Tag(11)]
        public bool Held;
        [Tag(12)]
        public Order PitOrder;
        [Tag(13)]
        public OrderCommand PitCommand;
        [Tag(14)]
        public int ReplaceLocalID;
        [Tag(15)]
        public ProviderLoadingState LoadingState;
        [Tag(16)]
        public bool Activate;
        [Tag(17)]
        public RootABOrder RootABOrder;
        [Tag(18)]
        public ChildABOrder ChildABOrder;
        [Tag(19)]
        public OrderLink OrderLink;
        [Tag(20)]
        public OCOOrderLink OCOOrderLink;
        [Tag(21)]
        public OsmOrderLink OsmOrderLink;
        [Tag(22)]
        public Session Session;
        [Tag(23)]
        public SessionEnd SessionEnd;
        [Tag(24)]
        public CommandSessionRec CommandSession;
        [Tag(25)]
        public Account Account;
        [Tag(26)]
        public RoutedChildOrderLink RoutedChildOrderLink;
        [Tag(27)]
        public CommissionRecord Commissions;
        /// <summary>
        /// A request can hold child requests of its own type, so a message may nest to any depth.
        /// </summary>
        [Tag(100)]
        public List<OrderRequest> OrderRequests;
        [Tag(1000)]
        public OrderData OrderData;
        public OrderRequest() { }
    }
    public class OrderData
    {
        /// <summary>
        /// The three maximum IDs take tags 10 to 12, below the lists grouped from 100 upward.
        /// </summary>
        [Tag(10)]
        public int MaxOrderID;
        [Tag(11)]
        public int MaxCommonID;
        [Tag(12)]
        public int MaxSessionID;
        [Tag(100)]
        public List<Order> Orders;
        [Tag(101)]
        public List<OrderCommand> Commands;
        [Tag(102)]
        public List<OrderVersion> Versions;
        [Tag(103)]
        public List<State> States;
        [Tag(104)]
        public List<Fill> Fills;
        [Tag(105)]
        public List<RootABOrder> RootABs;
        [Tag(106)]
        public List<ChildABOrder> ChildABs;
        [Tag(110)]
        public List<OrderExtendedData> OrderExtData;
        [Tag(111)]
        public List<FillExtendedData> FillExtData;
        [Tag(120)]
        public List<OrderLink> OrderLinks;
        [Tag(121)]
        public List<OCOOrderLink> OCOOrderLinks;
        [Tag(122)]
        public List<OsmOrderLink> OsmOrderLinks;
        [Tag(123)]
        public List<RoutedChildOrderLink> RoutedChildOrderLinks;
        /// <summary>
        /// PurgeOrders uses the Order type again under its own tag, kept separate from Orders at
        /// 100.
        /// </summary>
        [Tag(130)]
        public List<Order> PurgeOrders;
    }
}
