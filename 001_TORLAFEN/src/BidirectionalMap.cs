/*
 * Keeps a two-way mapping between keys and values in two dictionaries, Direct from key to value
 * and Back from value to key, and exposes it through the standard dictionary interfaces. Each
 * member that reads or writes either dictionary first locks SyncRoot, so each operation sees both
 * sides together and leaves them updated together. Adds go through the indexer setter, which
 * writes both sides. Remove and Clear likewise edit both sides. Keys, Values and the enumerator
 * hand out copied lists, so a caller can iterate them while other threads change the map.
 */
using System;

namespace TORLAFEN
{
    public class BidirectionalMap<TKey, TValue> : System.Collections.Generic.IDictionary<TKey, TValue>, System.Collections.Generic.ICollection<System.Collections.Generic.KeyValuePair<TKey, TValue>>
    {
        /// <summary>
        /// Exposed so a caller can hold the same lock across several calls; Monitor locks are
        /// re-entrant, so the map's own members still work inside such a block.
        /// </summary>
        public object SyncRoot { get { return _SyncRoot; } }
        private object _SyncRoot = new Object();

        private readonly System.Collections.Generic.Dictionary<TKey, TValue> Direct = new System.Collections.Generic.Dictionary<TKey, TValue>();
        private readonly System.Collections.Generic.Dictionary<TValue, TKey> Back = new System.Collections.Generic.Dictionary<TValue, TKey>();

        public TValue this[TKey key]
        {
            // A missing key gives default(TValue) rather than an exception, so here a stored
            // default value looks the same as an absent key; TryGetValue tells them apart.
            get { lock (SyncRoot) { TValue result; if (this.Direct.TryGetValue(key, out result)) { return result; } return default(TValue); } }
            // A key that already has a value first loses that value's back entry; e.g. with 1→"a",
            // setting this[1] = "b" removes "a" from Back and leaves 1→"b" and "b"→1.
            set { lock (SyncRoot) { TValue old; if (Direct.TryGetValue(key, out old)) Back.Remove(old); Direct[key] = value; Back[value] = key; } }
        }

        public TKey GetBack(TValue value)
        {
            lock (SyncRoot)
            {
                TKey result;
                if (this.Back.TryGetValue(value, out result)) { return result; }
                return default(TKey);
            }
        }

        /// <summary>
        /// Adds only when neither side is taken. If the key exists, it returns that key with its
        /// current value. If the value exists, it returns the key that already holds it. After a
        /// successful add it returns the default pair.
        /// </summary>
        public System.Collections.Generic.KeyValuePair<TKey, TValue> TryAdd(TKey key, TValue value)
        {
            lock (SyncRoot)
            {
                TValue val;
                if (Direct.TryGetValue(key, out val)) return new System.Collections.Generic.KeyValuePair<TKey, TValue>(key, val);
                TKey k;
                if (Back.TryGetValue(value, out k)) return new System.Collections.Generic.KeyValuePair<TKey, TValue>(k, value);
                this[key] = value;
                return default(System.Collections.Generic.KeyValuePair<TKey, TValue>);
            }
        }

        public bool ContainsValue(TValue value)
        {
            lock (SyncRoot) { return Back.ContainsKey(value); }
        }

        /// <summary>
        /// Unlike Dictionary.Add, an existing key is replaced rather than rejected.
        /// </summary>
        public void Add(TKey key, TValue value)
        {
            this[key] = value;
        }

        public bool ContainsKey(TKey key)
        {
            lock (SyncRoot) { return Direct.ContainsKey(key); }
        }

        public System.Collections.Generic.ICollection<TKey> Keys { get { lock (SyncRoot) { return new System.Collections.Generic.List<TKey>(Direct.Keys); } } }

        public bool Remove(TKey key)
        {
            lock (SyncRoot)
            {
                TValue value;
                if (Direct.TryGetValue(key, out value)) Back.Remove(value);
                return Direct.Remove(key);
            }
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            lock (SyncRoot) { return Direct.TryGetValue(key, out value); }
        }

        public System.Collections.Generic.ICollection<TValue> Values { get { lock (SyncRoot) { return new System.Collections.Generic.List<TValue>(Direct.Values); } } }
        public void Add(System.Collections.Generic.KeyValuePair<TKey, TValue> item)
        {
            this[item.Key] = item.Value;
        }

        public bool Contains(System.Collections.Generic.KeyValuePair<TKey, TValue> item)
        {
            lock (SyncRoot) { TValue value; return Direct.TryGetValue(item.Key, out value) && Equals(value, item.Value); }
        }

        public void Clear()
        {
            lock (SyncRoot)
            {
                Direct.Clear();
                Back.Clear();
            }
        }

        public void CopyTo(System.Collections.Generic.KeyValuePair<TKey, TValue>[] array, int arrayIndex)
        {
            lock (SyncRoot)
            {
                // Writes pairs in Direct's enumeration order starting at arrayIndex; the array
                // needs Count free slots from that index.
                foreach (TKey key in Direct.Keys) array[arrayIndex++] = new System.Collections.Generic.KeyValuePair<TKey, TValue>(key, Direct[key]);
            }
        }

        public int Count { get { lock (SyncRoot) { return Direct.Count; } } }
        public bool IsReadOnly { get { return false; } }
        public bool Remove(System.Collections.Generic.KeyValuePair<TKey, TValue> item)
        {
            // Removes only when the key currently maps to exactly this value; Contains and Remove
            // take the same lock again inside this one.
            lock (SyncRoot) { return Contains(item) && Remove(item.Key); }
        }

        public System.Collections.Generic.IEnumerator<System.Collections.Generic.KeyValuePair<TKey, TValue>> GetEnumerator()
        {
            // Enumerates a list copied under the lock, so later changes don't affect an
            // enumeration in progress.
            lock (SyncRoot) { return new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<TKey, TValue>>(Direct).GetEnumerator(); }
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
