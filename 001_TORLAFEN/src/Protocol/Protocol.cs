/*
 * Defines the messages exchanged between client and server, encoded with ProtoSharp, where each
 * Tag attribute gives the field number used in the encoded data. ClientRequest and ClientResponse
 * are envelopes whose fields each hold one kind of payload, such as logon, orders, prices,
 * accounts or contract lookups, and the smaller classes hold the details of each. APIData, carried
 * in ClientResponse.InitializationResponse, bundles lists of exchanges, contracts, accounts,
 * orders, positions and many other records into one message. The Data namespace adds market data
 * records: single ticks, per-contract tick batches and bars, each with a text form for display.
 */
using System;
using System.Collections.Generic;
using ProtoSharp.Core;

namespace TORLAFEN.Protocol
{
    public class ClientRequest
    {
        /// <summary>
        /// Tag numbers, not field names or declaration order, identify fields in the encoded data,
        /// so renumbering a field breaks decoding by any peer using the old number; a new field
        /// needs an unused number.
        /// </summary>
        [Tag(1)]
        public LogonRequest Logon;

        [Tag(2)]
        public OrderRequest Order;

        [Tag(3)]
        public PriceRequest Price;

        [Tag(4)]
        public MessageRequest Message;

        [Tag(5)]
        public AccountRequest Account;

        [Tag(6)]
        public ContractRequest Contracts;

        [Tag(7)]
        public Data.OsmAlgoList OsmAlgoList;

        [Tag(8)]
        public OsmAlgoListRequest LoadOsmAlgo;

        /// <summary>
        /// Uses tag 1000, well apart from the payload tags 1 to 8; the number must match what the
        /// peer encodes.
        /// </summary>
        [Tag(1000)]
        public AuthResponse AuthResponse;
        public override string ToString()
        {
            return Tools.DumpFields(this);
        }
    }

    public class ClientResponse
    {
        [Tag(1)]
        public AuthChallenge Challenge;

        [Tag(2)]
        public Error Error;

        [Tag(3)]
        public APIData InitializationResponse;

        /// <summary>
        /// The response reuses request types for Order, Account and Message, so the same classes
        /// travel in both directions, but the tag numbers differ from ClientRequest's for the same
        /// kinds (Account is 5 there and 6 here).
        /// </summary>
        [Tag(4)]
        public OrderRequest Order;

        [Tag(5)]
        public PriceResponse Price;

        [Tag(6)]
        public AccountRequest Account;

        [Tag(7)]
        public MessageRequest Message;

        [Tag(8)]
        public ContractResponse Contracts;

        [Tag(9)]
        public Data.OsmAlgoList OsmAlgoList;

        [Tag(10)]
        public List<Data.Trader> Traders;

        [Tag(11)]
        public List<Data.PitGroup> PitGroups;

        [Tag(12)]
        public List<Data.UserStatus> Relations;

        [Tag(13)]
        public Data.UserStatus UserStatus;

        [Tag(14)]
        public List<Data.Route> Routes;

        public override string ToString()
        {
            return Tools.DumpFields(this);
        }
    }

    /// <summary>
    /// Sub-responses carry their request back: SymbolLookupResponse.Request holds the lookup
    /// criteria and InfoResponse.Request holds the InfoRequest, next to the results.
    /// </summary>
    public class ContractResponse
    {
        [Tag(1)]
        public int BaseContractID;

        [Tag(2)]
        public List<Data.Contract> Contracts;

        [Tag(3)]
        public SymbolLookupResponse SymbolLookup;

        [Tag(4)]
        public InfoResponse Info;

        [Tag(5)]
        public Data.BaseContract BaseContract;
    }

    public class AuthResponse
    {
        [Tag(1)]
        public byte[] EncryptedKey;

        [Tag(2)]
        public byte[] IV;
    }

    /// <summary>
    /// Tags jump from 1 to 10 and 11; unused numbers in between take no space in the encoded data.
    /// </summary>
    public class AuthChallenge
    {
        [Tag(1)]
        public string ServerVersion;

        [Tag(10)]
        public byte[] PublicKeyM;

        [Tag(11)]
        public byte[] PublicKeyE;
    }

    public class LogonRequest
    {
        [Tag(1)]
        public string UserName;

        [Tag(2)]
        public string Password;

        [Tag(3)]
        public string ClientVersion;

        [Tag(4)]
        public string APIVersion;
    }

    public class Error
    {
        [Tag(1)]
        public string Message;

        [Tag(2)]
        public int UserID;
    }

    /// <summary>
    /// Bundles 33 list fields at tags 1 to 33, each list holding one Data type, plus LoginStatus at
    /// tag 1000.
    /// </summary>
    public class APIData
    {
        [Tag(1)]
        public List<Data.Exchange> Exchanges;

        [Tag(2)]
        public List<Data.Currency> Currencies;

        [Tag(3)]
        public List<Data.ContractGroup> ContractGroups;

        [Tag(4)]
        public List<Data.BaseContract> BaseContracts;

        [Tag(5)]
        public List<Data.Contract> Contracts;

        [Tag(6)]
        public List<Data.CommissionRecord> Commissions;

        [Tag(7)]
        public List<Data.Account> Accounts;

        [Tag(8)]
        public List<Data.Order> Orders;

        [Tag(9)]
        public List<Data.Fill> Fills;

        [Tag(10)]
        public List<Data.State> States;

        [Tag(11)]
        public List<Data.OrderVersion> Versions;

        [Tag(12)]
        public List<Data.OrderCommand> Commands;

        [Tag(13)]
        public List<Data.Position> Positions;

        [Tag(14)]
        public List<Data.Position> PrevPositions;

        [Tag(15)]
        public List<Data.Balance> CashHistory;

        [Tag(16)]
        public List<Data.UserStatus> Relations;

        [Tag(17)]
        public List<Data.Channel> ReadChannels;

        [Tag(18)]
        public List<Data.Channel> WriteChannels;

        [Tag(19)]
        public List<Data.PitGroup> PitGroups;

        [Tag(20)]
        public List<Data.Category> UserCategories;

        [Tag(21)]
        public List<Data.ClearingHouse> ClearingHouses;

        [Tag(22)]
        public List<Data.UserProperty> UserProperties;

        [Tag(23)]
        public List<Data.NewsMessage> NewsMessages;

        [Tag(24)]
        public List<Data.ChatMessage> ChatMessages;

        [Tag(25)]
        public List<Data.Trader> Traders;

        [Tag(26)]
        public List<Data.Margin> Margins;

        [Tag(27)]
        public List<Data.AllocationBlock> AllocBlocks;

        [Tag(28)]
        public List<Data.OrderExtendedData> OrderExtData;

        [Tag(29)]
        public List<Data.FillExtendedData> FillExtData;

        [Tag(30)]
        public List<Data.CurrencyRate> CurrencyRates;

        [Tag(31)]
        public List<Data.Route> Routes;

        [Tag(32)]
        public List<Data.CompoundPositionGroup> CompoundPositionGroups;

        [Tag(33)]
        public List<Data.ContractRiskLimit> ContractRiskLimits;

        [Tag(1000)]
        public Data.FailReason LoginStatus;
    }

    public class ContractRequest
    {
        [Tag(1)]
        public int BaseContractID;

        [Tag(2)]
        public Data.SymbolLookupCriteria SymbolLookup;

        [Tag(3)]
        public InfoRequest Info;
    }

    /// <summary>
    /// Holds only the Dummy flag; ClientRequest carries it in LoadOsmAlgo at tag 8.
    /// </summary>
    public class OsmAlgoListRequest
    {
        [Tag(1)]
        public bool Dummy;
    }
    public class InfoRequest
    {
        [Tag(1)]
        public InfoRequestType Type;

        [Tag(2)]
        public int ContractID;
    }

    public class SymbolLookupResponse
    {
        [Tag(1)]
        public Data.SymbolLookupCriteria Request;

        [Tag(2)]
        public List<Data.Contract> Contracts;

        [Tag(3)]
        public List<Data.BaseContract> BaseContracts;
    }

    public class InfoResponse
    {
        [Tag(1)]
        public InfoRequest Request;

        [Tag(2)]
        public Data.QuoteDetails QuoteDetails;

        [Tag(3)]
        public Data.IndexInfo IndexInfo;
    }
}

namespace TORLAFEN.Data
{
    public class Tick
    {
        [Tag(1)]
        public DateTime Timestamp;

        [Tag(2)]
        public float Price;

        /// <summary>
        /// Volume is 16-bit, and Volume32 at tag 7 holds a 32-bit volume; ToString prints only
        /// Volume.
        /// </summary>
        [Tag(3)]
        public ushort Volume;

        [Tag(4)]
        public byte Type;

        [Tag(5)]
        public bool Deleted;

        [Tag(6)]
        public string Exchange;

        [Tag(7)]
        public uint Volume32;

        [Tag(8)]
        public int ExchangeID;

        /// <summary>
        /// Timestamp is shown in local time. A deleted tick gets " Bad". After that, Exchange text
        /// is added as it stands if set, or else " at " plus ExchangeID when it is nonzero. E.g.
        /// Volume 5, Price 101.25, not deleted, Exchange null and ExchangeID 7 end with "5 @ 101.25
        /// at 7"; with ExchangeID 0 the text ends at the price.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Tick {0} {1} @ {2}{3}{4}",
                Timestamp.ToLocalTime().ToString("MM/dd/yy HH:mm:ss"),
                Volume,
                Price,
                Deleted ? " Bad" : "",
                Exchange != null ? Exchange : ExchangeID != 0 ? " at " + ExchangeID : String.Empty);
        }
    }

    public class Ticks
    {
        [Tag(1)]
        public int ContractID;

        [Tag(2)]
        public DateTime Day;

        /// <summary>
        /// Items uses tag 100, apart from the header fields ContractID and Day at tags 1 and 2.
        /// </summary>
        [Tag(100)]
        public List<Tick> Items;
    }

    public class Bar
    {
        [Tag(1)]
        public DateTime Timestamp;

        [Tag(2)]
        public double Open;

        [Tag(3)]
        public double High;

        [Tag(4)]
        public double Low;

        [Tag(5)]
        public double Close;

        [Tag(6)]
        public double Settle;

        [Tag(7)]
        public uint Volume;

        [Tag(8)]
        public uint Ticks;

        [Tag(9)]
        public DateTime CloseTimestamp;

        [Tag(10)]
        public uint OpenTimestampTicks;

        [Tag(11)]
        public uint CloseTimestampTicks;

        /// <summary>
        /// Volume64, UpVolume and DownVolume are 64-bit, next to the 32-bit Volume; ToString prints
        /// Volume, not Volume64.
        /// </summary>
        [Tag(12)]
        public ulong Volume64;

        [Tag(13)]
        public uint UpTicks;

        [Tag(14)]
        public uint DownTicks;

        [Tag(15)]
        public ulong UpVolume;

        [Tag(16)]
        public ulong DownVolume;

        /// <summary>
        /// This is the only field in Bar without a Tag attribute, so the tag-based encoding has no
        /// field number for it.
        /// </summary>
        public bool Markdown;

        /// <summary>
        /// Prints the open and close timestamps in local time and leaves out Settle, Ticks,
        /// Volume64, the timestamp tick counts and Markdown.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Bar T:{0} O:{1} H:{2} L:{3} C:{4} V:{5} UT:{6} UV:{7} DT:{8} DV:{9} CT:{10}", Timestamp.ToLocalTime(), Open, High, Low, Close, Volume,
                UpTicks, UpVolume, DownTicks, DownVolume, CloseTimestamp.ToLocalTime());
        }
    }
}
