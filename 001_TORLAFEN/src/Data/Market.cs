/*
 * Market data records sent by the server: a quote snapshot per contract, a depth-of-market book
 * and a batch of bars, with each field numbered by its Tag for serialization.
 */
using System;
using System.Collections.Generic;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    /// <summary>
    /// Copied into the API Price type before OnPriceChanged is raised.
    /// </summary>
    public class Quote
    {
        [Tag(1)]
        public int ContractID;
        [Tag(2)]
        public double AskPrice;
        [Tag(3)]
        public int AskVol;
        [Tag(4)]
        public double BidPrice;
        [Tag(5)]
        public int BidVol;
        [Tag(6)]
        public DateTime LastDateTime;
        [Tag(7)]
        public double LastPrice;
        [Tag(8)]
        public int LastVol;
        [Tag(9)]
        public double OpenPrice;
        [Tag(10)]
        public double HighPrice;
        [Tag(11)]
        public double LowPrice;
        [Tag(12)]
        public int TotalVol;
        [Tag(13)]
        public int OpenInterest;
        [Tag(14)]
        public double Settlement;
    }

    /// <summary>
    /// Book of one contract, best level first
    /// </summary>
    public class DOM
    {
        [Tag(1)]
        public int ContractID;
        /// <summary>
        /// AskLevels and AskSizes are parallel, so size i belongs to level i; the bid arrays pair
        /// the same way.
        /// </summary>
        [Tag(2)]
        public double[] AskLevels;
        [Tag(3)]
        public int[] AskSizes;
        [Tag(4)]
        public double[] BidLevels;
        [Tag(5)]
        public int[] BidSizes;
    }

    public class Bars
    {
        [Tag(1)]
        public int ContractID;
        [Tag(100)]
        public List<Bar> Items;
    }

    public class Histogram { }
}
