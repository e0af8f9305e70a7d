/*
 * Provides keyed collections in two groups. The `SafeDictionary` family wraps a dictionary or
 * sorted list and guards every compound operation with one `SyncRoot` lock. The other group is
 * unsynchronized `Dictionary`/`SortedList` subclasses whose `new` indexers change what a missing
 * key does: create and store a value, return a shared dummy, or return the default. The creating
 * containers plug into the safe wrapper through its `Container` type parameter, and their creator
 * is assigned after construction. `OrderedList` keeps a list sorted by binary-search insertion.
 * `RangeMap` stores int keys as merged runs of equal values. `SafeSet` is a locked presence set.
 */
namespace TORLAFEN
{
	using System;
	using System.Collections;
	using System.Collections.Generic;

	/// <summary>
	/// `Container` is created by the field initializer before any derived constructor runs, which
	/// is why derived classes assign the creator to `m_List` afterwards.
	/// </summary>
	public class SafeDictionary<TKey, TValue, Container> where Container : IDictionary<TKey, TValue>, new()
	{
		// this is an interesting approach I saw in C5 library(opensource)
		// using the SyncRoot approach allows to ensure very easy atomic access to multiple methods
		private object _SyncRoot = new object();
		public object SyncRoot
		{
			get { return _SyncRoot; }
		}

		protected Container m_List = new Container();
		public Container List
		{
			get { return m_List; }
		}

		/// <summary>
		/// Reads the count without taking the lock, so the value can be stale while another thread
		/// is writing.
		/// </summary>
		public int Count
		{
			get
			{
				return m_List.Count;
			}
		}

		public TValue this[TKey key]
		{
			get
			{
				// A missing key yields `default(TValue)` and is not inserted, so a stored default
				// value looks the same as a missing key.
				TValue v = default(TValue);
				lock (SyncRoot)
				{
					m_List.TryGetValue(key, out v);
				}
				return v;
			}
			set
			{
				lock (SyncRoot)
				{
					m_List[key] = value;
				}
			}
		}

		public void Add(TKey key, TValue value)
		{
			lock (SyncRoot)
			{
				m_List.Add(key, value);
			}
		}

		/// <summary>
		/// Returns the value already stored under the key and leaves it unchanged. Otherwise it
		/// adds the new value and returns `default(TValue)`. A stored default therefore cannot be
		/// told apart from a successful add.
		/// </summary>
		public TValue TryAdd(TKey key, TValue value)
		{
			lock (SyncRoot)
			{
				if (m_List.ContainsKey(key))
				{
					return m_List[key];
				}

				m_List.Add(key, value);
				return default(TValue);
			}
		}

		/// <summary>
		/// `notfound` is the result returned when the key is absent. The predicate is only
		/// evaluated on a present value.
		/// </summary>
		public bool RemoveIf(TKey key, System.Predicate<TValue> pred, bool notfound)
		{
			lock (SyncRoot)
			{
				if (m_List.ContainsKey(key))
				{
					if (pred(m_List[key]))
					{
						m_List.Remove(key);
						return true;
					}
					return false;
				}
				return notfound;
			}
		}

		public bool RemoveAllIf(System.Predicate<TValue> pred)
		{
			lock (SyncRoot)
			{
				// Keys are collected first and removed afterwards, because removing entries while
				// enumerating the container would invalidate the enumerator.
				List<TKey> removal_list = new List<TKey>();
				foreach (KeyValuePair<TKey, TValue> pair in m_List)
				{
					if (pred(pair.Value))
						removal_list.Add(pair.Key);
				}
				foreach (TKey key in removal_list)
				{
					m_List.Remove(key);
				}
				return removal_list.Count > 0;
			}
		}

		public bool ContainsKey(TKey key)
		{
			lock (SyncRoot)
			{
				return m_List.ContainsKey(key);
			}
		}

		public void Clear()
		{
			lock (SyncRoot)
			{
				m_List.Clear();
			}
		}

		public bool Remove(TKey key)
		{
			lock (SyncRoot)
			{
				return m_List.Remove(key);
			}
		}

		public TValue Extract(TKey key)
		{
			return Extract(key, default(TValue));
		}

		public TValue Extract(TKey key, TValue notfound)
		{
			TValue res = notfound;
			lock (SyncRoot)
			{
				if (m_List.ContainsKey(key))
				{
					res = m_List[key];
					m_List.Remove(key);
				}
			}
			return res;
		}

		/// <summary>
		/// Runs inside `RemoveAllIf`'s lock, so selecting and removing happen as one atomic step.
		/// The results list is filled as a side effect of the predicate.
		/// </summary>
		public IEnumerable<TValue> ExtractIf(System.Predicate<TValue> pred)
		{
			List<TValue> results = new List<TValue>();
			RemoveAllIf(x => { if (pred(x)) { 
				results.Add(x); 
				return true;
			} return false; });
			return results;
		}

		// this function replaces an existing value with a new value; a missing key is set only with notfound=true
		// returns false also if the key doesn't exist (with notfound=false) or the predicate fails
		public bool ReplaceIf(TKey key, System.Predicate<TValue> pred, TValue newvalue, bool notfound)
		{
			lock (SyncRoot)
			{
				bool exists = m_List.ContainsKey(key);
				if ((notfound && !exists) || (exists && pred(m_List[key])))
				{
					m_List[key] = newvalue;
					return true;
				}
				return false;
			}
		}

		public List<TValue> CopyValues
		{
			get
			{
				lock (SyncRoot)
				{
					return new List<TValue>(m_List.Values);
				}
			}
		}

		/// <summary>
		/// Returns the container's live values collection without locking. Callers must hold
		/// `SyncRoot` themselves while enumerating it.
		/// </summary>
		public ICollection<TValue> SyncValues
		{
			get
			{
				return m_List.Values;
			}
		}

		// this one locks the SyncRoot for eternity - use with care
		public System.Collections.Generic.IEnumerable<TKey> LockedKeys
		{
			// Being an iterator, the lock is taken on the first `MoveNext` and released only when
			// enumeration finishes or the enumerator is disposed. The same thread must consume it,
			// since the lock is a monitor.
			get
			{
				lock (SyncRoot)
				{
					foreach (TKey item in m_List.Keys)
					{
						yield return item;
					}
				}
			}
		}

		public System.Collections.Generic.IEnumerable<TValue> LockedValues
		{
			get
			{
				lock (SyncRoot)
				{
					foreach (TValue item in m_List.Values)
					{
						yield return item;
					}
				}
			}
		}

		public IEnumerable<KeyValuePair<TKey, TValue>> LockedDictionary
		{
			get
			{
				lock (SyncRoot)
				{
					foreach (var item in m_List)
					{
						yield return item;
					}
				}
			}
		}

		/// <summary>
		/// Snapshot and clear happen under one lock, so no value added concurrently is lost between
		/// them.
		/// </summary>
		public List<TValue> ClearValues()
		{
			lock (SyncRoot)
			{
				List<TValue> values = new List<TValue>(m_List.Values);
				m_List.Clear();
				return values;
			}
		}

		public Dictionary<TKey, TValue> ClearDictionary()
		{
			lock (SyncRoot)
			{
				Dictionary<TKey, TValue> copy = new Dictionary<TKey, TValue>(m_List);
				m_List.Clear();
				return copy;
			}
		}

		public List<TKey> Keys
		{
			get
			{
				lock (SyncRoot)
				{
					return new List<TKey>(m_List.Keys);
				}
			}
		}

		public override string ToString()
		{
			System.Text.StringBuilder ret = new System.Text.StringBuilder();
			lock (SyncRoot)
			{
				foreach (var item in m_List)
				{
					ret.AppendFormat("{0}:{1}\n", item.Key, item.Value);
				}
			}
			return ret.ToString();
		}

		/// <summary>
		/// The action runs while the lock is held and the container is being enumerated. The action
		/// must not add or remove entries, even through this same object, because the lock is
		/// re-entrant and the enumerator would be invalidated.
		/// </summary>
		public void ForEach(System.Action<KeyValuePair<TKey, TValue>> action)
		{
			lock (SyncRoot)
			{
				foreach (var item in m_List)
				{
					action(item);
				}
			}
		}
	}

	public class SafeDictionary<TKey, TValue> : SafeDictionary<TKey, TValue, Dictionary<TKey, TValue>>
	{
	}

	public class SafeSortedList<TKey, TValue> : SafeDictionary<TKey, TValue, SortedList<TKey, TValue>>
	{
		/// <summary>
		/// Returns the value with the highest key, or the default when empty.
		/// </summary>
		public TValue Last
		{
			get
			{
				lock (SyncRoot)
				{
					return m_List.Count > 0 ? m_List.Values[m_List.Count - 1] : default(TValue);
				}
			}
		}

		/// <summary>
		/// Scans from the end for the largest key strictly less than `key`. With keys 10, 20, 30,
		/// `Pred(25)` returns the value at 20, `Pred(30)` returns the value at 20, and `Pred(10)`
		/// returns the default.
		/// </summary>
		public TValue Pred(TKey key)
		{
			lock (SyncRoot)
			{
				for (int i = m_List.Count - 1; i >= 0; --i)
				{
					if (m_List.Comparer.Compare(m_List.Keys[i], key) < 0)
						return m_List.Values[i];
				}
			}
			return default(TValue);
		}

		public bool TryGetValue(TKey interval, out TValue val)
		{
			lock (SyncRoot)
			{
				return m_List.TryGetValue(interval, out val);
			}
		}

		public void ForEachValue(System.Action<TValue> action)
		{
			lock(SyncRoot)
			{
				foreach(var pair in m_List.Values)
				{
					action(pair);
				}
			}
		}
	}

	public class CreatingSafeDictionary<TKey, TValue> : SafeDictionary<TKey, TValue, CreatingDictionary<TKey, TValue>>
	{
		public CreatingSafeDictionary(System.Converter<TKey, TValue> creator)
		{
			m_List.m_Creator = creator;
		}

		/// <summary>
		/// `m_List` is statically typed as `CreatingDictionary`, so this getter calls its creating
		/// indexer and stores a new value for a missing key. The same object accessed through a
		/// `SafeDictionary` reference uses the base getter, which returns the default and creates
		/// nothing.
		/// </summary>
		public new TValue this[TKey key]
		{
			get
			{
				lock (SyncRoot)
				{
					return m_List[key];
				}
			}
			set
			{
				lock (SyncRoot)
				{
					base[key] = value;
				}
			}
		}
	}

	public class SafeDefaultDictionary<TKey, T> : CreatingSafeDictionary<TKey, T> where T : new()
	{
		public SafeDefaultDictionary()
			: base(Create) { }
		/// <summary>
		/// Value types get their default, and reference types get a fresh instance per missing key.
		/// </summary>
		private static T Create(TKey key)
		{
			if (typeof(T).IsValueType)
				return default(T);
			return new T();
		}
	}

	public class CreatingSortedList<TKey, T> : SortedList<TKey, T>
	{
		public System.Converter<TKey, T> m_Creator = null;
		public CreatingSortedList() { }
		public CreatingSortedList(IDictionary<TKey, T> other, System.Converter<TKey, T> creator)
			: base(other)
		{
			m_Creator = creator;
		}

		public CreatingSortedList(System.Converter<TKey, T> creator)
		{
			m_Creator = creator;
		}
		/// <summary>
		/// This `new` indexer applies only through a `CreatingSortedList`-typed reference. Through
		/// `SortedList` or `IDictionary`, a missing key throws as usual. With the parameterless
		/// constructor and no creator assigned, a missing key fails when the null creator is
		/// invoked.
		/// </summary>
		public new T this[TKey key]
		{
			get
			{
				T ret;
				if (base.TryGetValue(key, out ret) == false)
					base[key] = ret = m_Creator(key);
				return ret;
			}
			set
			{
				base[key] = value;
			}
		}
	}

	public class DefaultCreatingSortedList<TKey, T> : CreatingSortedList<TKey, T> where T : new()
	{
		public DefaultCreatingSortedList()
			: base((TKey key) => { if (typeof(T).IsValueType) return default(T); return new T(); }) { }

		public DefaultCreatingSortedList(IDictionary<TKey, T> other)
			: base(other, (TKey key) => { if (typeof(T).IsValueType) return default(T); return new T(); }) { }
	}

	public class CreatingDictionary<TKey, T> : Dictionary<TKey, T>
	{
		public System.Converter<TKey, T> m_Creator = null;
		public CreatingDictionary() { }
		public CreatingDictionary(System.Converter<TKey, T> creator)
		{
			m_Creator = creator;
		}

		/// <summary>
		/// Hides rather than overrides the base indexer, so creation happens only when called
		/// through a `CreatingDictionary`-typed reference. A missing key with no creator set fails
		/// when the null creator is invoked.
		/// </summary>
		public new T this[TKey key]
		{
			get
			{
				T ret;
				if (base.TryGetValue(key, out ret) == false)
					base[key] = ret = m_Creator(key);
				return ret;
			}
			set
			{
				base[key] = value;
			}
		}
	}

	public class DummyDictionary<TKey, T> : Dictionary<TKey, T> where T : new()
	{
		/// <summary>
		/// One instance is shared by every miss for this closed generic type and is never stored.
		/// For reference types, mutating the returned object changes what all later misses return.
		/// </summary>
		private static T dummy = typeof(T).IsValueType ? default(T) : new T();
		public DummyDictionary() { }
		public new T this[TKey key]
		{
			get
			{
				T r;
				if (base.TryGetValue(key, out r) == false)
					return dummy;
				return r;
			}
			set
			{
				base[key] = value;
			}
		}
		/// <summary>
		/// Unlike the indexer, this stores a fresh value for a missing key and returns that stored
		/// value.
		/// </summary>
		protected T Get(TKey key)
		{
			T r;
			if (base.TryGetValue(key, out r) == false)
				base[key] = r = typeof(T).IsValueType ? default(T) : new T();
			return r;
		}
	}

	public class CreatingSafeSortedList<TKey, TValue> : SafeDictionary<TKey, TValue, CreatingSortedList<TKey, TValue>>
	{
		public CreatingSafeSortedList(System.Converter<TKey, TValue> creator)
		{
			m_List.m_Creator = creator;
		}
		public new TValue this[TKey key]
		{
			get
			{
				lock (SyncRoot)
				{
					return m_List[key];
				}
			}
			set
			{
				lock (SyncRoot)
				{
					base[key] = value;
				}
			}
		}
		public bool TryGetValue(TKey key, out TValue value)
		{
			lock (SyncRoot)
			{
				return m_List.TryGetValue(key, out value);
			}
		}
	}

	public class DefaultCreatingDictionary<TKey, T> : CreatingDictionary<TKey, T> where T : new()
	{
		public DefaultCreatingDictionary()
			: base((TKey key) => { if (typeof(T).IsValueType) return default(T); return new T(); }) { }
	}

	// usage: x = data[key] where data is the NullList
	public class NullDictionary<TKey, T> : Dictionary<TKey, T>
	{
		/// <summary>
		/// Returns the default for a missing key without inserting anything.
		/// </summary>
		public new T this[TKey key]
		{
			get { T ret; if (TryGetValue(key, out ret) == false) ret = default(T); return ret; }
			set { base[key] = value; }
		}

		/// <summary>
		/// Returns the first match in the dictionary's enumeration order, or the default when
		/// nothing matches.
		/// </summary>
		public T FindFirst(System.Predicate<T> pred)
		{
			foreach (var item in this.Values)
			{
				if (pred(item))
					return item;
			}
			return default(T);
		}
	}

	public class NullSortedList<TKey, TValue> : SortedList<TKey, TValue>
	{
		public NullSortedList() { }
		public NullSortedList(IDictionary<TKey, TValue> dictionary) : base(dictionary) { }
		public new TValue this[TKey key]
		{
			get { TValue ret; if (TryGetValue(key, out ret) == false) ret = default(TValue); return ret; }
			set { base[key] = value; }
		}
	}

	// will maintain the items ordered by the IComparer
	// note that this version isn't thread-safe, as it's done for performance reasons
	// if need, use with SafeDictionary<int, OrderedList>
	public class OrderedList<T> : List<T>, System.Collections.Generic.IComparer<T>
	{
		public OrderedList() { }
		public OrderedList(IEnumerable<T> list)
			: base(list)
		{
			// order the list
			this.Sort(this);
		}

		/// <summary>
		/// A negative `BinarySearch` result is the complement of the insertion point. For [1, 3,
		/// 5], `Add(4)` gets ~2, inserts at 2, and returns 2. An equal item is inserted at the
		/// position of whichever equal element the search found. Calls through a `List&lt;T&gt;`
		/// reference use the base `Add` and append unsorted.
		/// </summary>
		public new int Add(T item)
		{
			int index = BinarySearch(item, this);
			if (index < 0)
				index = ~index;
			Insert(index, item);
			return index;
		}

		public new bool Contains(T item)
		{
			int index = BinarySearch(item, this);
			return index >= 0;
		}

		/// <summary>
		/// Returns a negative number, the complement of the insertion point, when the item is
		/// absent, rather than -1.
		/// </summary>
		public int IndexOf(T item)
		{
			return BinarySearch(item, this);
		}

		public void AddRange(IEnumerable<T> items)
		{
			foreach (var item in items)
				Add(item);
		}
		/// <summary>
		/// The constructor's sort and every search use this comparison, so an override changes both
		/// consistently.
		/// </summary>
		public virtual int Compare(T x, T y)
		{
			return Comparer<T>.Default.Compare(x, y);
		}
	}

	// contains consequent int ranges & their values exactly (all boundaries are clear)
	public class RangeMap<T>
	{
		class Range : IComparable<Range>
		{
			public int StartRange, EndRange;
			public T Value;
			public override string ToString()
			{
				return String.Format("{0}-{1}, {2}", StartRange, EndRange, Value);
			}

			public int CompareTo(Range other)
			{
				return this.StartRange.CompareTo(other.StartRange);
			}
		}
		/// <summary>
		/// Ranges are disjoint and sorted by `StartRange`, with both bounds inclusive.
		/// </summary>
		readonly List<Range> List = new List<Range>();
		/// <summary>
		/// A key inside an existing range with a different value is carved out of it (trimmed from
		/// an end or split in three), and control falls through to insert a one-key range at
		/// `index`. For [1-5:A], `Add(3,B)` yields [1-2:A], [3-3:B], [4-5:A]. A new key extends
		/// only one equal-valued neighbour, so for [1-2:A], [4-5:A], `Add(3,A)` gives [1-3:A],
		/// [4-5:A].
		/// </summary>
		public void Add(int key, T value)
		{
			int index = 0;
			if (List.Count > 0)
			{
				index = IndexOf(key);
				if (index >= 0)
				{
					// modify the existing range
					var r = List[index];
					if (object.Equals(r.Value, value))
						return; // nothing to do here
					if (r.StartRange == r.EndRange)
					{
						r.Value = value;
						return; // no need for ranges, just a value
					}
					if (key == r.StartRange)
						++r.StartRange;
					else if (key == r.EndRange)
					{
						--r.EndRange;
						// The new one-key range must go after the shortened range, not before it.
						++index;
					}
					else
					{
						// split to 3
						int orig_end = r.EndRange;
						r.EndRange = key - 1;
						Range tmp = new Range() { StartRange = key + 1, EndRange = orig_end, Value = r.Value };
						++index;
						List.Insert(index, tmp);
					}
				}
				else
				{
					index = ~index;
					if (index > 0)
					{
						Range prev = List[index - 1];
						if (Equals(prev.Value, value) && prev.EndRange == key - 1)
						{
							// update boundaries & finish
							prev.EndRange = key;
							return;
						}
					}
					if (index < List.Count)
					{
						Range next = List[index];
						if (Equals(next.Value, value) && next.StartRange == key + 1)
						{
							// update boundaries & finish
							next.StartRange = key;
							return;
						}
					}
				}
			}
			// add a new list item
			Range r2 = new Range() { StartRange = key, EndRange = key, Value = value };
			List.Insert(index, r2);
		}
		/// <summary>
		/// Returns the index of the range covering `key`, or the complement of the insertion index.
		/// For [1-5], [8-8]: key 3 searches to ~1, finds that [1-5] covers it, and returns 0. Key 6
		/// is not covered, so it returns ~1.
		/// </summary>
		int IndexOf(int key)
		{
			Range tmp = new Range() { StartRange = key };
			int index = List.BinarySearch(tmp);

			if (index >= 0)
				return index; // if  StartRange == key found

			index = ~index;
			if (index > 0)
			{
				// if EndRange >= key found (see Add() for the special Index usage)
				Range prev = List[index - 1];
				if (key <= prev.EndRange)
					return index - 1;
			}
			return ~index;
		}
		public bool Contains(int key)
		{
			return IndexOf(key) >= 0;
		}
		public T this[int key]
		{
			get
			{
				int index = IndexOf(key);
				// Reading an uncovered key throws, while `TryGet` reports it with false instead.
				if (index < 0)
					throw new IndexOutOfRangeException();
				return List[index].Value;
			}
			set
			{
				Add(key, value);
			}
		}

		public bool TryGet(int key, out T value)
		{
			value = default(T);
			int index = IndexOf(key);
			if (index < 0)
				return false;
			value = List[index].Value;
			return true;
		}
		public override string ToString()
		{
			return string.Join("\n", List.ConvertAll(x => x.ToString()).ToArray());
		}
	}

	/// <summary>
	/// Locks on the container itself. The stored byte only marks presence.
	/// </summary>
	public class SafeSet<T, Container> where Container : IDictionary<T, byte>, new()
	{
		readonly Container Data = new Container();
		public void Set(T item) { lock (Data) Data[item] = 1; }
		public void Remove(T item) { lock (Data) Data.Remove(item); }
		public void Clear() { lock (Data) Data.Clear(); }
		public bool Has(T item) { lock (Data) return Data.ContainsKey(item); }
	}

	/// <summary>
	/// Items are kept in a `SortedList`, so `T` must be comparable by the default comparer.
	/// </summary>
	public class SafeSet<T> : SafeSet<T, SortedList<T, byte>> { }
}
