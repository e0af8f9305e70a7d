using System;
using System.Collections.Generic;

namespace TORLAFEN.Data {
	/// <summary>
	/// Container for general entities and those referenced in orders
	/// </summary>
	public class Cache {
		public static T Get<TKey, T>( TKey Key ) {
			return Cache<TKey, T>.Get( Key );
		}

		public static T Get<T>( Int32 Key ) {
			return Get<Int32, T>( Key );
		}

		public static T GetExisting<T>( Int32 key ) {
			var res = Get<Int32, T>( key );
			if (res == null)
				throw new NullReferenceException( string.Format( "{0} #{1} not found", typeof( T ).Name, key ) );
			return res;
		}

		public static T Get<T>( String Key ) {
			return Get<String, T>( Key );
		}

		public static bool Contains<T>( String Key ) {
			return Cache<String, T>.Contains( Key );
		}

		public static void Put<TKey, T>( TKey Key, T Item ) {
			Cache<TKey, T>.Put( Key, Item );
		}

		public static void Remove<TKey,T>( TKey key, T item ) {
			Cache<TKey, T>.Remove( key );
        }

		public static List<T> GetList<T>() {
			return Cache<Int32,T>.GetList();
		}

		public static Type FindType( string typeName ) {
			var res = Type.GetType( typeName, false, true );
            return res ?? Type.GetType( "TORLAFEN.Data." + typeName, false, true );
		}
	}

	/// <summary>
	/// Cache is a NameID container that allows to find items by NameID, not by Key.
	/// All items should be previously loaded and added via Put command
	/// Typically used to hold Exchanges, Accounts, Contract and Heads
	/// </summary>
	/// <typeparam name="TKey"></typeparam>
	/// <typeparam name="T"></typeparam>
	public class Cache<TKey,T> {
		static SafeDictionary<TKey, T> m_List = new SafeDictionary<TKey, T>();

		public static T Get( TKey Key ) 
		{
			return m_List[Key];
		}

		public static bool Contains( TKey Key ) {
			return m_List.ContainsKey( Key );
		}

		public static void SafeAction( TKey Key, MyFunc<TKey, T> newitem, Action<T> action ) {
			lock (m_List.SyncRoot) {
				if (m_List.ContainsKey( Key )) {
					action( m_List[Key] );
                } else {
					// https://connect.microsoft.com/VisualStudio/feedback/details/540247/arraysegment-dictionarytkey-tvalue-result-in-nullreferenceexception
					// if we insert into m_List first, all hell breaks loose due to LINQ using indexer for each of it's elements
					// not sure how to fix that with 2.0 compiler, so we have to break it into two statements
					T newItem = newitem(Key);
					m_List[Key] = newItem; 
					action(newItem);
				}
			}
		}
		public static void Put( TKey Key, T item ) {
			m_List[Key] = item;
		}

		public static List<T> GetList() {
			return m_List.CopyValues;
		}

		public static void ForEach( Action<KeyValuePair<TKey,T>> action ) {
			m_List.ForEach( action );
		}

		public static object SyncRoot {
			get {
				return m_List.SyncRoot;
			}
		}

		public static void Remove(TKey key) {
			m_List.Remove( key );
		}

		public static void RemoveIf(Predicate<T> pred ) {
			m_List.RemoveAllIf( pred );
		}
	}
}
