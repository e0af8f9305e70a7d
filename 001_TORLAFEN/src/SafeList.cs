/*
 * Wraps a List<T> and takes SyncRoot's lock around each change, so single operations are atomic
 * across threads. Bulk removals happen under that lock and hand the items back, so callers can
 * process them without holding it.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace TORLAFEN
{
    /// <summary>
    /// 스레드 동기화를 보장하는 컬렉션 입니다.
    /// </summary>
    /// <typeparam name="T">타입명</typeparam>
    public class SafeList<T>
    {
        protected List<T> m_List;
        /// <summary>
        /// Exposed so callers can lock it to combine several calls into one atomic step.
        /// </summary>
        public object SyncRoot { get { return _SyncRoot; } }
        private object _SyncRoot = new object();

        public SafeList()
        {
            m_List = new List<T>();
        }
        public SafeList(IEnumerable<T> list)
        {
            m_List = new List<T>(list);
        }
        /// <summary>
        /// 요소의 개수
        /// </summary>
        public int Count { get { int count; lock (SyncRoot) { count = m_List.Count; } return count; } }
        /// <summary>
        /// Returns the count read inside the same lock, right after this add.
        /// </summary>
        public int Add(T item)
        {
            int count;
            lock (SyncRoot)
            {
                m_List.Add(item);
                count = m_List.Count;
            }
            return count;
        }

        /// <summary>
        /// Removes the first equal item, if there is one, and returns the count afterwards.
        /// </summary>
        public int Remove(T item)
        {
            int count;
            lock (SyncRoot)
            {
                m_List.Remove(item);
                count = m_List.Count;
            }
            return count;
        }

        /// <summary>
        /// Swaps in a new list instead of copying, so the returned list is the former storage and
        /// no longer shared with this object.
        /// </summary>
        public List<T> Clear()
        {
            List<T> clearedItems;
            lock (SyncRoot)
            {
                clearedItems = m_List;
                m_List = new List<T>();
            }
            return clearedItems;
        }

        public void ForEach(Action<T> action)
        {
            // The lock is held while the action runs on each item, so other threads calling into
            // this list wait until it finishes.
            lock (SyncRoot)
            {
                m_List.ForEach(action);
            }
        }

        /// <summary>
        /// 조건에 해당하는 데이터 제거 합니다.
        /// </summary>
        public void RemoveIf(Predicate<T> predicate)
        {
            lock (SyncRoot)
            {
                m_List.RemoveAll(predicate);
            }
        }

        /// <summary>
        /// 조건에 해당하는 데이터를, 제거와 추출 합니다.
        /// </summary>
        public IEnumerable<T> ExtractIf(Predicate<T> pred)
        {
            // Capacity is only a size hint, read before the lock is taken.
            var extracted_list = new List<T>(m_List.Count);
            int index;
            lock (SyncRoot)
            {
                // Walks backwards so RemoveAt does not shift items still to be visited, then
                // reverses the result to restore list order. For [1,2,3,4] with an even test it
                // removes 4 then 2, collects [4,2] and returns [2,4].
                for (index = m_List.Count - 1; index >= 0; index--)
                {
                    var obj = m_List[index];
                    if (pred(obj))
                    {
                        m_List.RemoveAt(index);
                        extracted_list.Add(obj);
                    }
                }
            }
            extracted_list.Reverse();
            return extracted_list;
        }

        public IEnumerable<T> ClearValues()
        {
            IEnumerable<T> t;
            lock (SyncRoot)
            {
                // Unlike Clear, copies the items and empties the existing list in place.
                t = new List<T>(m_List);
                m_List.Clear();
            }
            return t;
        }
    }

}
