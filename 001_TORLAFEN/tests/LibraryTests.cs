/*
 * Exercises the library's collections, helpers, logging, static cache and data entities. Each test
 * builds small inputs and checks the exact results, so the expected values double as worked
 * examples of each member's rules. Beyond the static `Cache` and the log folder, the tests share
 * no state. `Log` must be started before writing and stopped before its file is read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using TORLAFEN.Data;
using TORLAFEN.HashTools;
using TORLAFEN.Protocol;
using Xunit;

namespace TORLAFEN.Tests
{
    public class CollectionTests
    {
        [Fact]
        public void SafeDictionaryFamilyKeepsItsRules()
        {
            // Traced steps: `TryAdd` gives null when it adds and the present value when the key
            // exists. The value is not replaced, because the later `ReplaceIf` still finds "a"
            // under key 1. For a missing key, the last flag of `RemoveIf`/`ReplaceIf` decides the
            // result, and `ReplaceIf(5, …, true)` inserts "e", which `Extract(5)` returns later.
            var d = new SafeDictionary<int, string>();
            Assert.Null(d.TryAdd(1, "a"));
            Assert.Equal("a", d.TryAdd(1, "b"));
            Assert.Null(d[2]);
            Assert.True(d.RemoveIf(9, x => false, true));
            Assert.False(d.RemoveIf(1, x => x == "z", true));
            Assert.False(d.ReplaceIf(5, x => true, "e", false));
            Assert.True(d.ReplaceIf(5, x => true, "e", true));
            Assert.True(d.ReplaceIf(1, x => x == "a", "A", false));
            Assert.Equal(new[] { "A" }, d.ExtractIf(x => x == "A"));
            Assert.Equal("e", d.Extract(5));
            Assert.Equal("none", d.Extract(5, "none"));
            Assert.Equal(0, d.Count);
            // Keys are given out of order. `Last` is the value of the highest key (3). `Pred(3)`
            // gives the value of the next lower key (2), and `Pred(1)` gives null because no key
            // is lower.
            var sorted = new SafeSortedList<int, string> { [3] = "c", [1] = "a", [2] = "b" };
            Assert.Equal(("c", "b", null), (sorted.Last, sorted.Pred(3), sorted.Pred(1)));
            // Reading a missing key creates and stores a value, so `Add` on it is kept and the
            // second read sees the same one-item list.
            var created = new SafeDefaultDictionary<string, List<int>>();
            created["x"].Add(1);
            Assert.Single(created["x"]);
            // A missing key reads as null rather than throwing, and `FindFirst` searches values.
            var nulls = new NullDictionary<int, string> { [1] = "a" };
            Assert.Equal((null, "a"), (nulls[2], nulls.FindFirst(x => x == "a")));
        }

        [Fact]
        public void ListsQueuesAndSets()
        {
            // `ExtractIf` removes and returns the matching items in order, and `Clear` returns
            // what was left before emptying.
            var list = new SafeList<int>(new[] { 1, 2, 3, 4 });
            Assert.Equal(new[] { 2, 4 }, list.ExtractIf(x => x % 2 == 0));
            Assert.Equal(new[] { 1, 3 }, list.Clear());
            Assert.Equal(0, list.Count);
            var que = new SafeQue<int>();
            que.Enqueue(1);
            que.Enqueue(2);
            Assert.Equal(1, que.Dequeue());
            Assert.Equal(new[] { 2 }, que.ClearValues());
            // On an empty queue of int, `DequeueOrNull` gives the default 0.
            Assert.Equal(0, que.DequeueOrNull());
            var sync = new SyncQueue<string>();
            // With nothing queued, the timed `Dequeue` returns null once the short timeout passes.
            Assert.Null(sync.Dequeue(10));
            // The producer sleeps first, so the next `Dequeue` must block until an item arrives.
            // The two items come out in enqueue order.
            new Thread(() => { Thread.Sleep(50); sync.Enqueue("x"); sync.Enqueue("y"); }).Start();
            Assert.Equal("x", sync.Dequeue(5000));
            Assert.Equal("y", sync.Dequeue(5000));
            Assert.Equal("Queue 2/2", sync.GetStats());
            // The initial items are sorted to {1, 5}, and `Add(3)` returns the index it was
            // inserted at, 1.
            var ordered = new OrderedList<int>(new[] { 5, 1 });
            Assert.Equal(1, ordered.Add(3));
            Assert.Equal(new[] { 1, 3, 5 }, ordered);
            Assert.True(ordered.Contains(5));
            Assert.False(ordered.Contains(4));
            var set = new SafeSet<string>();
            set.Set("a");
            Assert.True(set.Has("a"));
            set.Remove("a");
            Assert.False(set.Has("a"));
        }

        [Fact]
        public void BidirectionalMapKeepsBothDirections()
        {
            // `GetBack` looks up a key by its value.
            var map = new BidirectionalMap<int, string> { { 1, "one" }, { 2, "two" } };
            Assert.Equal((2, "one"), (map.GetBack("two"), map[1]));
            // "two" already belongs to key 2, so nothing is added and the clashing pair comes
            // back. A successful add returns default.
            Assert.Equal(new KeyValuePair<int, string>(2, "two"), map.TryAdd(3, "two"));
            Assert.Equal(default, map.TryAdd(3, "three"));
            // Replacing a key's value drops its old reverse entry, so `GetBack("two")` then gives
            // the int default 0.
            map[2] = "deux";
            Assert.False(map.ContainsValue("two"));
            Assert.Equal(0, map.GetBack("two"));
            // Removing by key also removes that key's value from the reverse side.
            Assert.True(map.Remove(1));
            Assert.False(map.ContainsValue("one"));
            Assert.Equal(new[] { 2, 3 }, map.Select(p => p.Key).OrderBy(k => k));
        }

        [Fact]
        public void RangeMapSplitsAndJoinsRanges()
        {
            var map = new RangeMap<char>();
            // Five adjacent keys with the same value are stored as one range 1-5. Setting key 3
            // splits it into three ranges.
            for (int i = 1; i <= 5; i++)
                map.Add(i, 'a');
            map[3] = 'b';
            Assert.Equal("1-2, a\n3-3, b\n4-5, a", map.ToString());
            // Setting either end of a range splits off a single-key range.
            map[5] = 'c';
            map[1] = 'c';
            Assert.Equal("1-1, c\n2-2, a\n3-3, b\n4-4, a\n5-5, c", map.ToString());
            map[3] = 'a';
            Assert.Equal('a', map[3]);
            Assert.False(map.TryGet(6, out _));
            // A key outside every range throws from the indexer, while `TryGet` returns false.
            Assert.Throws<IndexOutOfRangeException>(() => map[0]);
            // Keys 7 and 11 stay uncovered: ranges join only adjacent keys, even when 10 and 12
            // share the value 'd'.
            map.Add(8, 'c');
            map.Add(12, 'd');
            map.Add(10, 'd');
            Assert.False(map.Contains(7) || map.Contains(11));
            Assert.Equal(('c', 'd'), (map[8], map[10]));
        }
    }

    public class HelperTests
    {
        [Fact]
        public void ToolsSequences()
        {
            // `Tail` keeps the last n items, or all of them when there are fewer. Without a count
            // it drops only the first item.
            Assert.Equal(new[] { 3, 4, 5 }, Tools.Tail(new[] { 1, 2, 3, 4, 5 }, 3));
            Assert.Equal(new[] { 1, 2 }, Tools.Tail(new[] { 1, 2 }, 3));
            Assert.Equal(new[] { 2, 3 }, Tools.Tail(new[] { 1, 2, 3 }));
            // The result is ascending, not in order of first appearance (3, 1, 2).
            Assert.Equal(new[] { 1, 2, 3 }, Tools.Distinct(new[] { 3, 1, 2, 3, 1 }));
            // Only items in all three inputs are kept, each once despite the repeated 2.
            Assert.Equal(new[] { 2, 3 }, Tools.Intersect(new[] { 1, 2, 3 }, new[] { 3, 2, 2 }, new[] { 2, 3, 4 }));
            // Each group pairs the key (`Left`) with its items (`Right`), in key order: 1 occurs
            // twice, 2 once.
            Assert.Equal(new[] { "1:2", "2:1" }, Tools.GroupBy(new List<int> { 1, 1, 2 }, x => x).Select(g => g.Left + ":" + g.Right.Count));
            // Five items in chunks of 2 give sizes 2, 2, 1.
            Assert.Equal(new[] { 2, 2, 1 }, Tools.GroupByCount(new[] { 1, 2, 3, 4, 5 }, 2).Select(g => g.Count));
            // Right item "b" has key 2, matching only left item 2, so the one result is "b" + 2.
            Assert.Equal(new[] { "b2" }, Tools.Join(new[] { 1, 2 }, x => x, new[] { "b" }, x => 2, (l, r) => r + l));
            var src = new List<int> { 1, 2, 3, 4 };
            // `Extract` removes the matches from the source list itself and returns them.
            Assert.Equal(new[] { 2, 4 }, Tools.Extract(src, x => x % 2 == 0));
            Assert.Equal(new[] { 1, 3 }, src);
            Assert.Equal(6, Tools.Sum(new[] { 1, 2, 3 }, x => x));
            Assert.Equal(4, Tools.First(new[] { 3, 4 }, x => x > 3));
        }

        [Fact]
        public void ToolsStringsAndSides()
        {
            // A space goes before each capital after the first and before the digit.
            Assert.Equal("Calendar Spread 2", Tools.ExpandCamelCasing("CalendarSpread2"));
            // A camel-cased name of several words becomes its initials, and a single word stays
            // whole.
            Assert.Equal(("CS", "Butterfly"), (Tools.MakeAbbrev("CalendarSpread"), Tools.MakeAbbrev("Butterfly")));
            Assert.True(Tools.StrEqual("abc", "ABC"));
            // Two nulls do not count as equal.
            Assert.False(Tools.StrEqual(null, null));
            // Leading and repeated spaces are skipped, and the second part keeps the rest of the
            // text, inner space included.
            Assert.Equal(new[] { "a", "b c" }, Tools.Split(" a  b c", 2));
            Assert.Equal("", Tools.StrLimit(null, 3));
            // `BuyToCover` counts as a buy side, and `SellShort` as a short side that is not a
            // buy.
            Assert.Equal((true, false, true), (Tools.IsBuySide(OrderSide.BuyToCover), Tools.IsBuySide(OrderSide.SellShort), Tools.IsShortSide(OrderSide.SellShort)));
            // `Buy` opens a position and `BuyToCover` does not.
            Assert.Equal((true, false), (Tools.IsOpenSide(OrderSide.Buy), Tools.IsOpenSide(OrderSide.BuyToCover)));
        }

        [Fact]
        public void EnumMathPairAndLazyValues()
        {
            // The second argument switches off case sensitivity: "working" matches `Working` only
            // when it is true.
            Assert.True(Enum<OrderState>.TryParse("working", true, out var state));
            Assert.Equal(OrderState.Working, state);
            Assert.False(Enum<OrderState>.TryParse("working", false, out _));
            Assert.Equal(OrderState.Unknown, Enum<OrderState>.GetMaxValue());
            // Text that does not parse falls back to `None`.
            Assert.Equal(OrderState.None, Enum<OrderState>.ParseDefault("nope"));
            Assert.Equal(6, MathExt.GCD(12, 18));
            // Over several numbers: gcd(8,12)=4, then gcd(4,20)=4. A zero argument gives the other
            // number.
            Assert.Equal(4, MathExt.GCD(8, 12, 20));
            Assert.Equal((5, 5), (MathExt.GCD(0, 5), MathExt.GCD(5, 0)));
            // The `Left` values are equal, so `Right` decides: "b" sorts after "a".
            Assert.True(new Pair<int, string>(1, "b").CompareTo(new Pair<int, string>(1, "a")) > 0);
            Assert.Equal(new intPair(1, 2), new intPair(1, 2));
            Assert.False(new intPair(1, 2).Equals((object)null) || new intPair(1, 2).Equals((object)"x"));
            int calls = 0;
            // The factory runs once. `Value` and the int conversion both read the cached 1, until
            // `Reset` forces a second call.
            var lazy = new LazyValueInt(() => ++calls);
            Assert.Equal((1, 1), (lazy.Value, (int)lazy));
            lazy.Reset();
            Assert.Equal(2, lazy.Value);
            // `calls` is 2 here. The first read runs ++calls=3, which is not > 3, so it gives NaN.
            // NaN is not kept, so the next read calls again (4 > 3) and gets 1.0.
            var nan = new LazyValueDouble(() => ++calls > 3 ? 1.0 : double.NaN);
            Assert.Equal(double.NaN, nan.Value);
            Assert.Equal(1.0, nan.Value);
        }

        [Fact]
        public void FieldsAreDumpedByName()
        {
            var request = new ClientRequest { Logon = new LogonRequest { UserName = "trader" }, Contracts = new ContractRequest { BaseContractID = 4 } };
            // Only fields that were set appear: the null password and other default fields are
            // left out, and nested objects become child elements.
            Assert.Equal("<ClientRequest >\n<Logon UserName=trader />\n<Contracts BaseContractID=4 />\n</ClientRequest>", Tools.DumpFields(request));
            // Fields are looked up by name and give a getter and setter working on any instance of
            // that type.
            var field = FieldCache<LogonRequest>.Fields["Password"];
            field.SetValue(request.Logon, "pw");
            Assert.Equal("pw", field.GetValue(request.Logon));
            // The `Type` argument decides which default is tested, and for `DateTime` it is
            // `MinValue`.
            Assert.True(Field<int>.GetIsDefault(typeof(DateTime))(DateTime.MinValue));
        }
    }

    public class LogAndCacheTests
    {
        [Fact]
        public void LogWritesADailyFileInItsFolder()
        {
            // A fresh folder, so exactly one log file can match below.
            var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Log.Start(dir);
            Log.WriteLine("hello {0}", 42);
            // The format names argument {1} while only one is given. The test expects the log to
            // record "log error" instead of throwing.
            Log.WriteLine(Severity.Wrn, "bad format {1}", 1);
            // Stopping before the file is read makes the written lines available in it.
            Log.Stop();
            // The file name ends with today's date as yyyyMMdd and ".log".
            var file = Assert.Single(Directory.GetFiles(dir, "*" + DateTime.Today.ToString("yyyyMMdd") + ".log"));
            var text = File.ReadAllText(file);
            Assert.Contains("hello 42", text);
            Assert.Contains("log error", text);
        }

        [Fact]
        public void CacheFindsEntitiesByKey()
        {
            // The same entity type is stored under an int key and under a string key, and each key
            // type is looked up on its own.
            Cache.Put(17, new Exchange { ID = 17, Name = "CME" });
            Cache.Put("CME", new Exchange { ID = 17, Name = "CME" });
            Assert.Equal("CME", Cache.Get<Exchange>(17).Name);
            Assert.True(Cache.Contains<Exchange>("CME"));
            // A missing entity throws `NullReferenceException` with a message naming type and key.
            Assert.Equal("Exchange #18 not found", Assert.Throws<NullReferenceException>(() => Cache.GetExisting<Exchange>(18)).Message);
            Cache.Remove(17, Cache.Get<Exchange>(17));
            Assert.Null(Cache.Get<Exchange>(17));
            // Key 5 is absent, so the factory creates the entity before the action sets its name.
            // `Single` holds only while no other Exchange is listed in the process-wide cache.
            Cache<int, Exchange>.SafeAction(5, id => new Exchange { ID = id }, x => x.Name = "new");
            Assert.Equal("new", Cache.GetList<Exchange>().Single().Name);
            // The type name is matched without regard to case.
            Assert.Equal(typeof(Data.Order), Cache.FindType("order"));
        }
    }

    public class EntityTests
    {
        static Compound.CommonLegDeclaration Leg(int qty, string monthYear) { return new Compound.CommonLegDeclaration { Quantity = qty, MonthYear = monthYear }; }

        [Fact]
        public void CompoundNamesShowWhatDiffersBetweenLegs()
        {
            var spread = new Compound { CompoundType = CompoundType.CalendarSpread };
            // The legs differ in month, so each month is listed with its signed quantity after the
            // first word of the base name and the abbreviation "CS".
            Assert.Equal("ES CS +Z6,-H7", spread.ComposeContractName("ES Mini", DateTime.MinValue, new List<Compound.CommonLegDeclaration> { Leg(1, "Z6"), Leg(-1, "H7") }));
            var fly = new Compound { CompoundType = CompoundType.Butterfly };
            // All legs share Z6, so the month joins the symbol, and only the quantities follow the
            // type name. The trailing spaces are part of the expected text.
            Assert.Equal("ESZ6 Butterfly 1 ,2 ,1 ", fly.ComposeContractName("ES", DateTime.MinValue, new List<Compound.CommonLegDeclaration> { Leg(1, "Z6"), Leg(2, "Z6"), Leg(1, "Z6") }));
        }

        [Fact]
        public void ExtendedDataSurvivesWriteAndLoad()
        {
            var root = new OsmRootOrder { AlgoName = "TWAP", AlgoParams = new Dictionary<string, string> { ["slices"] = "4", ["end"] = "16:00" } };
            var data = new OrderExtendedData { OrderID = 3, OsmRoot = root };
            // `BeforeWrite` stores the root order in its written form. Nulling the object proves
            // that `AfterLoad` rebuilds it from that form, algorithm parameters included.
            data.BeforeWrite();
            data.OsmRoot = null;
            data.AfterLoad();
            Assert.Equal("TWAP", data.OsmRoot.AlgoName);
            Assert.Equal(root.AlgoParams, data.OsmRoot.AlgoParams);
            // `ParentKey` follows `OrderID`.
            Assert.Equal(3, data.ParentKey);
            var iceberg = new OrderExtendedData { IcebergData = new IcebergData { DripQty = 5 } };
            iceberg.BeforeWrite();
            // `BeforeWrite` records which kind of extended data is held, and `AfterLoad` uses it
            // to restore the iceberg object.
            Assert.Equal("IcebergData", iceberg.TypeName);
            iceberg.IcebergData = null;
            iceberg.AfterLoad();
            Assert.Equal(5, iceberg.IcebergData.DripQty);
            Assert.Empty(OsmRootOrder.UnformatAlgoParams(""));
        }

        [Fact]
        public void RiskLimitsReplaceAndRemove()
        {
            var limit = new ContractRiskLimit { ContractID = 8, Limits = new RiskLimit() };
            Assert.True(limit.Empty);
            limit.Limits.Add(LimitType.MaxPosition, 5);
            // A second add of the same limit type replaces the first, so one parameter with value
            // 7 remains.
            limit.Limits.Add(LimitType.MaxPosition, 7);
            Assert.Equal((8, 7), (limit.ID, limit.Limits.Parameters.Single().Value));
            Assert.False(limit.Limits.Remove(LimitType.MaxOrderQuantity));
            Assert.True(limit.Limits.Remove(LimitType.MaxPosition));
            // Emptiness follows the shared `Limits` object, which is now empty.
            Assert.True(new AccountRiskLimit { Limits = limit.Limits }.Empty);
        }

        [Fact]
        public void RouteKindsSkipAWrongKind()
        {
            // Commas, semicolons and spaces all separate kinds. "Bond" is skipped and the rest
            // keep their order.
            var route = new Route { Name = "R", Kinds = "Future,Bond;Option Equity" };
            route.ParseKinds();
            Assert.Equal(new[] { ContractKind.Future, ContractKind.Option, ContractKind.Equity }, route.ContractKinds);
            // After parsing, the source text is cleared.
            Assert.Null(route.Kinds);
        }

        [Fact]
        public void SessionsSoftwareAndCertificates()
        {
            // The session end copies the session ID and is stamped with the current UTC time.
            var end = new Session { ID = 4 }.GetSessionEnd();
            Assert.Equal(4, end.ID);
            Assert.True((DateTime.UtcNow - end.EndTime).TotalSeconds < 5);
            // Equality ignores `UserID` and compares title and key token.
            Assert.True(new UserSoftware { UserID = 1, AppTitle = "A", KeyToken = "k" }.Equals(new UserSoftware { UserID = 2, AppTitle = "A", KeyToken = "k" }));
            Assert.False(new UserSoftware { AppTitle = "A", KeyToken = "k" }.Equals(new UserSoftware { AppTitle = "A", KeyToken = "j" }));
            // The strong-name text is split into title, version and public key token.
            var cert = new Certificate("Trader, Version=1.2.3, Culture=neutral, PublicKeyToken=abc123");
            Assert.Equal(("Trader", "1.2.3", "abc123"), (cert.AppTitle, cert.Version, cert.HashCode));
            Assert.Equal("Trader 1.2.3", new Certificate(cert.StrongName).AppTitleVersion);
            // Text without that layout gives the fallback title.
            Assert.Equal("Unknown App", new Certificate("garbage").AppTitle);
        }
    }
}
