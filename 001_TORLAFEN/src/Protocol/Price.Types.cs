/*
 * Declares the price-data message contracts. PriceRequest holds subscription parameters plus
 * optional quote, depth, histogram, bar and tick payloads and raw byte blocks. PriceResponse uses
 * those same fields and adds a copy method. ContractData carries reference-data lists with the
 * highest contract and base contract IDs.
 */
namespace TORLAFEN.Protocol
{
    using TORLAFEN.Data;
    using ProtoSharp.Core;
    using System;
    using System.Collections.Generic;
    public class PriceRequest
    {
        [Tag(1)]
        public SubscribeType Subscribe;
        [Tag(2)]
        public SubscriptionType Type;
        [Tag(3)]
        public DateTime StartDate;
        [Tag(4)]
        public DateTime EndDate;
        [Tag(5)]
        public int Interval;
        [Tag(6)]
        public int SubscriptionID;
        [Tag(7)]
        public int ContractID;
        [Tag(8)]
        public int CurrencyID;
        /// <summary>
        /// Tags jump from 8 to 10 here; no field carries tag 9.
        /// </summary>
        [Tag(10)]
        public bool Delayed;
        [Tag(11)]
        public bool IgnoreSessionBoundaries;
        [Tag(12)]
        public int Priority;
        [Tag(13)]
        public int PendingRequestID;
        [Tag(99)]
        public bool Pit;
        [Tag(100)]
        public Quote Quote;
        [Tag(101)]
        public DOM DOM;
        [Tag(102)]
        public Histogram Histogram;
        [Tag(103)]
        public Bars Bars;
        [Tag(104)]
        public Ticks Ticks;
        [Tag(105)]
        public Tick Tick;
        [Tag(200)]
        public List<byte[]> RawData;
        public PriceRequest() { }
    }
    public class PriceResponse : PriceRequest
    {
        /// <summary>
        /// MemberwiseClone copies field values only, so the clone shares Quote, DOM, the RawData
        /// list and every other referenced object with the original; a change made to one of those
        /// through either copy shows in both.
        /// </summary>
        public PriceResponse Clone()
        {
            // Shallow copy
            return (PriceResponse)this.MemberwiseClone();
        }
    }
    public class ContractData
    {
        [Tag(101)]
        public List<Exchange> Exchanges;
        [Tag(102)]
        public List<Currency> Currencies;
        [Tag(103)]
        public List<BaseContract> BaseContracts;
        [Tag(104)]
        public List<Contract> Contracts;
        [Tag(105)]
        public List<ContractGroup> ContractGroups;
        [Tag(107)]
        public List<ClearingHouse> ClearingHouses;
        [Tag(108)]
        public int MaxContractID;
        [Tag(109)]
        public int MaxBaseContractID;
    }
}
