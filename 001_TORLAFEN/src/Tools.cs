/*
 * Static helpers for sequences, strings, reflection-based object dumps and order sides. Most
 * sequence methods are iterators, so no work happens until the result is enumerated, and it is
 * repeated on each enumeration. Intersect builds on First, Tail and Distinct. GroupBy returns
 * ListSegment views through GetRange instead of copies, so later changes to the caller's list show
 * through them. DumpFieldsNamed walks fields from FieldCache and recurses into class-typed fields
 * through DumpFieldsDyn, which uses reflection to pick the generic type argument at run time.
 */
using System.Collections;
using System.Collections.Generic;
using TORLAFEN.Data;
using System.Reflection;
using System;
using Pair = System.Collections.Generic.KeyValuePair<string, object>;
using List = System.Collections.Generic.List<object>;
using System.Text;

namespace TORLAFEN
{
    public static class Tools
    {
        /// <summary>
        /// Maps each element lazily; a null source gives an empty sequence instead of throwing.
        /// </summary>
        public static IEnumerable<Out> Convert<In, Out>(IEnumerable<In> src, MyFunc<In, Out> convert)
        {
            if (src != null)
            {
                foreach (In value in src)
                {
                    yield return convert(value);
                }
            }
        }

        /// <summary>
        /// Overload for untyped sequences: each element reaches the converter as object.
        /// </summary>
        public static IEnumerable<Out> Convert<Out>(IEnumerable src, MyFunc<object, Out> convert)
        {
            if (src != null)
            {
                foreach (object value in src)
                {
                    yield return convert(value);
                }
            }
        }

        /// <summary>
        /// Runs eagerly, unlike Convert; a null source is a no-op.
        /// </summary>
        public static void ForEach<T>(IEnumerable<T> src, Action<T> action)
        {
            if (src == null)
                return;

            foreach (T value in src)
            {
                action(value);
            }
        }

        public static IEnumerable<T> NotNull<T>(IEnumerable<T> src)
        {
            return src ?? Tools.Empty<T>();
        }

        /// <summary>
        /// Determines whether a sequence has a certain element (it copies Any method from LINQ)
        /// </summary>
        public static bool Contains<T>(IEnumerable<T> list, T item)
        {
            // Uses object.Equals, so a null item matches a null element; stops at the first match.
            foreach (T tmp in list)
            {
                if (object.Equals(tmp, item))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Stops at the first element the predicate accepts; an empty list gives false.
        /// </summary>
        public static bool Contains<T>(IEnumerable<T> list, Predicate<T> predicate)
        {
            foreach (T tmp in list)
            {
                if (predicate(tmp))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Unlike the single-item overload below, neither argument is null-checked here.
        /// </summary>
        public static IEnumerable<T> Concat<T>(IEnumerable<T> first, IEnumerable<T> second)
        {
            foreach (T item in first)
                yield return item;

            foreach (T item in second)
                yield return item;
        }

        /// <summary>
        /// A null first is treated as empty, and a null last is dropped, so this overload can never
        /// append a null element.
        /// </summary>
        public static IEnumerable<T> Concat<T>(IEnumerable<T> first, T last)
        {
            if (first != null)
            {
                foreach (var item in first)
                {
                    yield return item;
                }
            }

            if (last != null)
            {
                yield return last;
            }
        }

        public static IEnumerable<T> Concat<T>(params IEnumerable<T>[] lists)
        {
            foreach (IEnumerable<T> list in lists)
            {
                foreach (T item in list)
                    yield return item;
            }
        }

        public static IEnumerable<T> Concat<T>(IEnumerable<IEnumerable<T>> lists)
        {
            foreach (IEnumerable<T> list in lists)
            {
                foreach (T item in list)
                    yield return item;
            }
        }

        /// <summary>
        /// Sorts a copy with the default comparer, so T must be comparable, and output comes out
        /// ascending, not in source order. Each element is yielded only when it differs from its
        /// successor, so the last of each run survives. Example: {3,1,3,2} sorts to {1,2,3,3}; 1
        /// and 2 are yielded, the first 3 is skipped, and the final 3 is yielded after the loop.
        /// </summary>
        public static IEnumerable<T> Distinct<T>(IEnumerable<T> list)
        {
            List<T> sorted = new List<T>(list);
            sorted.Sort();
            for (int i = 0; i < sorted.Count - 1; ++i)
            {
                if (!sorted[i].Equals(sorted[i + 1]))
                    yield return sorted[i];
            }
            if (sorted.Count > 0)
                yield return sorted[sorted.Count - 1];
        }

        /// <summary>
        /// Keeps items present in every list. Each list adds at most one to an item's count: the
        /// first list through the ContainsKey check, the rest through Distinct. Example: {1,2,2},
        /// {2,3}, {2,1} gives counts 1→2, 2→3, so only 2 reaches lists.Length and is returned.
        /// Results come out in key order.
        /// </summary>
        public static IEnumerable<T> Intersect<T>(params IEnumerable<T>[] lists)
        {
            // collect all first list distinct items into result 
            SortedDictionary<T, int> result = new SortedDictionary<T, int>();
            foreach (T item in First(lists))
            {
                if (!result.ContainsKey(item))
                {
                    result.Add(item, 1);
                }
            }

            // begin from second list, check each item in the distinct list if it exists in the result dictionary
            int count;
            // Tail skips the first list, which was already counted when the dictionary was filled.
            foreach (IEnumerable<T> l in Tail(lists))
            {
                foreach (T item in Tools.Distinct(l))
                {
                    if (result.TryGetValue(item, out count))
                    {
                        result[item] = count + 1;
                    }
                }
            }

            // return each key with value equals lists.Length
            foreach (KeyValuePair<T, int> pair in result)
            {
                if (pair.Value == lists.Length)
                    yield return pair.Key;
            }
        }

        /// <summary>
        /// Groups only consecutive runs with equal keys, so the list should be ordered by key to
        /// get one group per key. Example: keys a,a,b,a give groups a(2), b(1), a(1). Each group is
        /// a live ListSegment over the caller's list.
        /// </summary>
        public static IEnumerable<Pair<K, IList<T>>> GroupBy<K, T>(List<T> list, Converter<T, K> getKey)
        {
            for (int begin = 0, end; begin < list.Count; begin = end)
            {
                K key = getKey(list[begin]);
                // Searches from begin for the first item whose key differs. The item at begin
                // matches its own key, so end moves past begin.
                end = list.FindIndex(begin, delegate(T item) { return !getKey(item).Equals(key); });
                // A negative result means no differing item remains, so the run reaches the end of
                // the list.
                if (end < 0)
                    end = list.Count;
                yield return new Pair<K, IList<T>>(key, GetRange(list, begin, end));
            }
        }

        /// <summary>
        /// Cuts the source into batches of count items, with a shorter final batch. Example: 12
        /// items with count 5 give 5, 5, 2. Each batch is a fresh list, so callers may keep it.
        /// </summary>
        public static IEnumerable<IList<T>> GroupByCount<T>(IEnumerable<T> srclist, int count)
        {
            List<T> list = new List<T>(count);
            foreach (T item in srclist)
            {
                list.Add(item);
                if (list.Count >= count)
                {
                    yield return list;
                    list = new List<T>(count);
                }
            }
            if (list.Count > 0)
                yield return list;
        }

        /// <summary>
        /// Keeps the last count items in a ring buffer of count+1 slots. index marks the oldest
        /// item and end the next write. One slot always stays free, so full and empty differ.
        /// Example: count=2 over 1..5 ends with slots [4,5,3], index=0, end=2, yielding 4 and 5. A
        /// shorter source is returned whole.
        /// </summary>
        public static IEnumerable<T> Tail<T>(IEnumerable<T> srclist, int count)
        {
            int index = 0;
            int end = 0;
            List<T> list = new List<T>();
            foreach (T item in srclist)
            {
                if (list.Count < end+1)
                    list.Add(item);
                else
                    list[end] = item;

                ++end;
                end = end % (count + 1);
                // The write caught up with the oldest item, so the oldest is dropped by advancing
                // index.
                if (end == index)
                    index = (index+1) % (count + 1);
            }
            for (int i = index; i != end; i = (i+1) % (count + 1))
            {
                yield return list[i];
            }
        }

        /// <summary>
        /// Skips exactly the first element and yields the rest.
        /// </summary>
        public static IEnumerable<T> Tail<T>(IEnumerable<T> srclist)
        {
            IEnumerator<T> en = srclist.GetEnumerator();
            en.MoveNext();
            while (en.MoveNext())
            {
                yield return en.Current;
            }
        }

        /// <summary>
        /// Inner join that keeps the order of left. Right items are indexed by key in a SortedList,
        /// so keys must be comparable. When right keys repeat, the later item overwrites the
        /// earlier one, and each left item joins at most once. Left items with no match are
        /// dropped.
        /// </summary>
        public static IEnumerable<ResultT> Join<LeftT, RightT, KeyT, ResultT>(IEnumerable<LeftT> left, MyFunc<LeftT, KeyT> leftKey,
            IEnumerable<RightT> right, MyFunc<RightT, KeyT> rightKey, MyFunc<LeftT, RightT, ResultT> result)
        {
            SortedList<KeyT, RightT> sortedRight = new SortedList<KeyT,RightT>();
            foreach (RightT item in right)
            {
                sortedRight[rightKey(item)] = item;
            }

            foreach (LeftT item in left)
            {
                KeyT key = leftKey(item);
                RightT found;
                if (sortedRight.TryGetValue(key, out found))
                {
                    yield return result(item, found);
                }
            }
        }

        /// <summary>
        /// Accumulates in an int, returning zero for an empty sequence.
        /// </summary>
        public static int Sum<ItemT>(IEnumerable<ItemT> items, MyFunc<ItemT, int> value)
        {
            int sum = 0;
            foreach (ItemT item in items)
            {
                sum += value(item);
            }
            return sum;
        }

        public static double Sum<ItemT>(IEnumerable<ItemT> items, MyFunc<ItemT, double> value)
        {
            double sum = 0;
            foreach (ItemT item in items)
            {
                sum += value(item);
            }
            return sum;
        }

        /// <summary>
        /// Separator for the Split helpers: only the space character, not tabs or newlines.
        /// </summary>
        private static char[] Space = new char[] { ' ' };

        /// <summary>
        /// Read-only window over the items at m_Offset up to m_Offset+m_Count of a List. It holds a
        /// reference to the list, so it sees later changes; members that would modify it throw.
        /// </summary>
        public class ListSegment<T> : IList<T>
        {
            public ListSegment(List<T> list)
                : this(list, 0, list.Count)
            { }

            public ListSegment(List<T> list, int offset, int count)
            {
                m_List = list;
                m_Offset = offset;
                m_Count = count;
            }

            public int Count { get { return m_Count; } }

            public int IndexOf(T item)
            {
                m_List.IndexOf(item, m_Offset, m_Count);
                throw new Exception("The method or operation is not implemented.");
            }

            public void Insert(int index, T item)
            {
                throw new Exception("The method or operation is not implemented.");
            }

            public void RemoveAt(int index)
            {
                throw new Exception("The method or operation is not implemented.");
            }

            /// <summary>
            /// Index 0 maps to m_Offset in the underlying list.
            /// </summary>
            public T this[int index]
            {
                get
                {
                    return m_List[index + m_Offset];
                }
                set
                {
                    throw new Exception("The method or operation is not implemented.");
                }
            }

            public void Add(T item)
            {
                throw new Exception("The method or operation is not implemented.");
            }

            public void Clear()
            {
                throw new Exception("The method or operation is not implemented.");
            }

            public bool Contains(T item)
            {
                return (this.IndexOf(item) >= 0);
            }

            /// <summary>
            /// Copies only the segment's items into array, starting at arrayIndex.
            /// </summary>
            public void CopyTo(T[] array, int arrayIndex)
            {
                m_List.CopyTo(m_Offset, array, arrayIndex, m_Count);
            }

            public bool IsReadOnly { get { return true; } }

            public bool Remove(T item)
            {
                throw new Exception("The method or operation is not implemented.");
            }

            /// <summary>
            /// Reads the underlying list at each step rather than from a snapshot.
            /// </summary>
            public IEnumerator<T> GetEnumerator()
            {
                for (int i = m_Offset; i < m_Offset + m_Count; ++i)
                {
                    yield return m_List[i];
                }
            }

            #region IEnumerable Members

            IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return this.GetEnumerator();
            }

            #endregion

            private List<T> m_List;
            private int m_Offset;
            private int m_Count;
        }

        /// <summary>
        /// end is exclusive: begin 2 and end 5 give a segment of the items at 2, 3 and 4.
        /// </summary>
        public static IList<T> GetRange<T>(List<T> list, int begin, int end)
        {
            return new ListSegment<T>(list, begin, end - begin);
        }

        public static IEnumerable<T> Empty<T>()
        {
            yield break;
        }

        public static IEnumerable<T> Single<T>(T item)
        {
            yield return item;
        }

        /// <summary>
        /// Filters a sequence of values based on a predicate.
        /// </summary>
        public static IEnumerable<T> Filter<T>(IEnumerable<T> source, Predicate<T> predicate)
        {
            if (source != null)
            {
                foreach (T value in source)
                {
                    if (predicate(value))
                    {
                        yield return value;
                    }
                }
            }
        }

        /// <summary>
        /// Moves matching items out of source in place and returns them in their original order.
        /// Walking backwards lets RemoveAt run without shifting unvisited indices, and Reverse
        /// restores the order. Example: [1,2,3,4] with an even test collects 4 then 2, returns
        /// [2,4] and leaves [1,3]. A null source gives a new empty list.
        /// </summary>
        public static List<T> Extract<T>(List<T> source, Predicate<T> predicate)
        {
            if (source != null)
            {
                var list = new List<T>(source.Count);
                for (int i = source.Count - 1; i >= 0; --i)
                {
                    var item = source[i];
                    if (predicate(item))
                    {
                        list.Add(item);
                        source.RemoveAt(i);
                    }
                }
                list.Reverse();
                return list;
            }
            return new List<T>();
        }

        /// <summary>
        /// Uses the runtime type, not the static one, to pick the fields to dump.
        /// </summary>
        public static string DumpFieldsDyn(object value, string name)
        {
            if (value == null)
            {
                return name + "=NULL";
            }

            return DumpFieldsDyn(value, value.GetType(), name);
        }

        public static string DumpFieldsDyn(object value, Type type, string name)
        {
            if (value == null)
            {
                return name + "=NULL";
            }

            // Using reflection to invoke the following method:
            //   public string DumpFieldsNamed<T>(T value, string name)
            MethodInfo me = typeof(Tools).GetMethod("DumpFieldsNamed");
            // Closes the generic method over type; Invoke throws if value is not assignable to it.
            MethodInfo go = me.MakeGenericMethod(new Type[] { type });
            return (string)go.Invoke(null, new object[] { value, name });
        }

        /// <summary>
        /// The tag name is the static type's name, not the runtime type's.
        /// </summary>
        public static string DumpFields<T>(T value)
        {
            return DumpFieldsNamed(value, typeof(T).Name);
        }

        /// <summary>
        /// Produces an XML-like line such as &lt;Order Qty=5 Tags=[2] /&gt; for the non-default
        /// fields. Class-typed fields, except strings, become nested elements on their own lines
        /// inside an open/close pair named after name.
        /// </summary>
        public static string DumpFieldsNamed<T>(T value, string name)
        {
            if (value == null)
            {
                return name + "=NULL";
            }

            StringBuilder text = new StringBuilder();
            StringBuilder children = new StringBuilder();
            text.AppendFormat("<{0} ", name);
            foreach (var field in FieldCache<T>.Fields.Values)
            {
                object o = field.GetValue(value);
                if (!field.IsDefault(o))
                {
                    string s;
                    // Arrays are tested before ICollection, which they implement, so they show
                    // their element type and length, not just a count.
                    if (field.FieldType.IsArray)
                    {
                        s = string.Format("{0}[{1}]", field.FieldType.GetElementType(), (o as Array).Length);
                    }
                    else if (o is ICollection)
                    {
                        s = string.Format("[{0}]", (o as ICollection).Count);
                    }
                    else if (field.FieldType.IsClass && field.FieldType != typeof(string))
                    {
                        children.AppendFormat("{0}\n", DumpFieldsDyn(o, field.FieldType, field.Name));
                        // Child objects only go into children, so continue skips the attribute
                        // text.
                        continue;
                    }
                    else
                    {
                        s = string.Format("{0}", o);
                    }

                    // Fields whose text is empty are left out, even when not default.
                    if (!string.IsNullOrEmpty(s))
                    {
                        text.AppendFormat("{0}={1} ", field.Name, s);
                    }
                }
            }
            if (children.Length == 0)
            {
                text.AppendFormat("/>");
            }
            else
            {
                text.AppendFormat(">\n{0}</{1}>", children.ToString(), name);
            }
            return text.ToString();
        }

        public static string ListToString<T>(IEnumerable<T> col)
        {
            return ListToString(col, item => item.ToString());
        }

        public static string ListToString<T>(IEnumerable<T> col, Converter<T, string> str)
        {
            StringBuilder text = new StringBuilder();
            int count = 0;
            // Value types are separated by commas and other types by newlines. Example: ints 1 and
            // 2 give "1,2," followed by "\ntotal: 2 items".
            string newline = "{0}" + (typeof(T).IsValueType ? "," : "\n");
            foreach (T item in col)
            {
                text.AppendFormat(newline, str(item));
                ++count;
            }
            text.AppendFormat("\ntotal: {0} items", count);
            return text.ToString();
        }

        /// <summary>
        /// One "key:value" line per pair, then a total line.
        /// </summary>
        public static string MapToString<TKey, TValue>(IEnumerable<KeyValuePair<TKey, TValue>> col)
        {
            StringBuilder text = new StringBuilder();
            int count = 0;
            foreach (KeyValuePair<TKey, TValue> pair in col)
            {
                text.AppendFormat("{0}:{1}\n", pair.Key, pair.Value);
                ++count;
            }
            text.AppendFormat("total: {0} items", count);
            return text.ToString();
        }

        /// <summary>
        /// Null or empty input gives an empty string; longer input is cut to maxlen characters.
        /// </summary>
        public static string StrLimit(string value, int maxlen)
        {
            if (value == null || value == string.Empty)
                return string.Empty;
            return value.Substring(0, Math.Min(value.Length, maxlen));
        }

        /// <summary>
        /// Inserts a space before an uppercase letter that follows a lowercase one, and at each
        /// switch between digits and non-digits. Example: "OrderId2Value" becomes "Order Id 2
        /// Value". A run of capitals stays together, so "HTTPServer" is unchanged.
        /// </summary>
        public static string ExpandCamelCasing(string src)
        {
            StringBuilder desc = new StringBuilder();
            bool wasLower = false;
            bool wasDigit = false;
            bool first = true;
            foreach (char ch in src)
            { 
                // ^ binds tighter than &&, so this reads !first && (wasDigit ^ IsDigit), meaning
                // no space is placed before the first character.
                if (wasLower && char.IsUpper(ch) || !first &&  wasDigit ^ char.IsDigit(ch))
                    desc.Append(' ');
                desc.Append(ch);
                wasLower = char.IsLower(ch);
                wasDigit = char.IsDigit(ch);
                first = false;
            }
            return desc.ToString();
        }

        /// <summary>
        /// A single word comes back unchanged; otherwise the result joins the first character of
        /// each word. Example: "OrderId2Value" gives "OI2V".
        /// </summary>
        public static string MakeAbbrev(string name)
        {
            string[] words = ExpandCamelCasing(name).Split(' ');
            if (words.Length == 1)
                return words[0];

            StringBuilder abbv = new StringBuilder();
            foreach (string word in words)
            {
                if (word.Length > 0)
                    abbv.Append(word[0]);
            }
            return abbv.ToString();
        }

        public static string[] Split(string str)
        {
            return str.Split(Space, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// At most count pieces are returned, with the last one keeping the rest of the string.
        /// </summary>
        public static string[] Split(string str, int count)
        {
                return str.Split(Space, count, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Case-insensitive comparison using the current culture. A null on either side gives
        /// false, even when both are null.
        /// </summary>
        public static bool StrEqual(string str, string str2)
        {
            if (str == null || str2 == null)
                return false;
            return string.Compare(str, str2, true) == 0;
        }

        /// <summary>
        /// Returns default(T) for an empty sequence, which cannot be told apart from a default
        /// first element.
        /// </summary>
        public static T First<T>(IEnumerable<T> src)
        {
            foreach (T value in src)
            {
                return value;
            }
            return default(T);
        }

        public static T First<T>(IEnumerable<T> src, Predicate<T> predicate)
        {
            foreach (T value in src)
            {
                if (predicate(value))
                {
                    return value;
                }
            }
            return default(T);
        }

        /// <summary>
        /// True for Buy and BuyToCover.
        /// </summary>
        public static bool IsBuySide(TORLAFEN.Data.OrderSide Side)
        {
            return Side == TORLAFEN.Data.OrderSide.Buy || Side == TORLAFEN.Data.OrderSide.BuyToCover;
        }

        /// <summary>
        /// True for SellShort and BuyToCover.
        /// </summary>
        public static bool IsShortSide(TORLAFEN.Data.OrderSide Side)
        {
            return Side == TORLAFEN.Data.OrderSide.BuyToCover || Side == TORLAFEN.Data.OrderSide.SellShort;
        }

        /// <summary>
        /// True for Buy and SellShort.
        /// </summary>
        public static bool IsOpenSide(TORLAFEN.Data.OrderSide Side)
        {
            return Side == TORLAFEN.Data.OrderSide.Buy || Side == TORLAFEN.Data.OrderSide.SellShort;
        }
        /// <summary>
        /// The comparison is strict: for a=1 and b=1.5 with precision 0.5, the difference equals
        /// precision, so the result is false.
        /// </summary>
        public static bool EqualDouble(double a, double b, double precision)
        {
            return System.Math.Abs(a - b) < precision;
        }
    }
}
