/*
 * Wire records for contracts, serialized by ProtoSharp with Tag giving each field's number. Tags
 * start at 2 in Contract and 3 in BaseContract because IDEntity and NamedEntity already hold 1 and
 * 2. A Contract points to its BaseContract by BaseContractID, and that to its exchange by
 * ExchangeID.
 */
using System;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class Contract : IDEntity
    {
        [Tag(2)]
        public string Symbol;
        [Tag(3)]
        public int BaseContractID;
        [Tag(4)]
        public DateTime ExpirationDate;
    }

    /// <summary>
    /// Root of a contract series; Name holds its description
    /// </summary>
    public class BaseContract : NamedEntity
    {
        [Tag(3)]
        public string Symbol;
        [Tag(4)]
        public int ExchangeID;
        [Tag(5)]
        public double ContractSize;
        [Tag(6)]
        public double TickSize;
        [Tag(7)]
        public double PriceMultiplier;
    }

    public enum ContractKind { Future, Option, Equity }

    public enum CompoundType { Custom, CalendarSpread, Butterfly }

    public class CompoundLeg { }

    public class QuoteDetails { }

    public class IndexInfo { }

    public class ContractFee { }

    public class PitRoute { }
}
