/*
 * Wire types for orders and their child records, plus helpers that store algorithm parameters as
 * one text value. An Order holds what the client sends, and OrderCommand and Fill name their order
 * through the OrderID inherited from OrderChild. FormatAlgoParams and UnformatAlgoParams turn a
 * parameter dictionary into name=value pairs joined by semicolons, and back again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public enum OrderSide { Buy, Sell, BuyToCover, SellShort }

    [Flags]
    public enum OrderFlags { None = 0, FOK = 1, GTC = 2 }

    public class Order : IDEntity
    {
        [Tag(2)]
        public int AccountID;
        [Tag(3)]
        public int ContractID;
        [Tag(4)]
        public OrderSide Side;
        [Tag(5)]
        public OrderType Type;
        [Tag(6)]
        public OrderFlags Flags;
        [Tag(7)]
        public double Price;
        [Tag(8)]
        public double Price2;
        [Tag(9)]
        public int Quantity;
    }

    public class OrderCommand : OrderChild
    {
        [Tag(3)]
        public CommandType Type;
        [Tag(4)]
        public CommandState State;
    }

    public class Fill : OrderChild
    {
        [Tag(3)]
        public double Price;
        [Tag(4)]
        public int Quantity;
        [Tag(5)]
        public DateTime Timestamp;
    }

    public class OsmRootOrder : ExtendedData
    {
        [Tag(10)]
        public string AlgoName;
        [Tag(11)]
        public Dictionary<string, string> AlgoParams;

        /// <summary>
        /// Writes the parameters as name=value pairs separated by semicolons
        /// </summary>
        public static string FormatAlgoParams(Dictionary<string, string> algoParams)
        {
            // null gives an empty string. Example: a=1 and b=2 become "a=1;b=2", in the
            // dictionary's enumeration order.
            return algoParams == null ? string.Empty : string.Join(";", algoParams.Select(p => p.Key + "=" + p.Value));
        }

        public static Dictionary<string, string> UnformatAlgoParams(string text)
        {
            var algoParams = new Dictionary<string, string>();
            // Empty segments are skipped, so null text, empty text or stray semicolons add
            // nothing.
            foreach (var pair in (text ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                // Splits only at the first '=', so "a=b=c" maps a to "b=c". A segment without '='
                // maps to an empty value, and a repeated name keeps its last value. The round trip
                // holds only when no name or value contains ';' and no name contains '='.
                var parts = pair.Split(new[] { '=' }, 2);
                algoParams[parts[0]] = parts.Length > 1 ? parts[1] : string.Empty;
            }
            return algoParams;
        }
    }

    public class OsmChildOrder : ExtendedData
    {
        [Tag(10)]
        public int OsmRootID;
    }

    public class IcebergData : ExtendedData
    {
        [Tag(10)]
        public int DripQty;
    }

    public class OrderVersion { }

    public class FillExtendedData { }

    public class AllocationBlock { }

    public class AllocationRule { }

    public class ChildABOrder { }

    public class ExtOrderState { }

    public class OrderLink { }

    public class OCOOrderLink { }

    public class OsmOrderLink { }

    public class CommandSessionRec { }

    public class CommissionRecord { }

    public class OsmAlgoList { }
}
