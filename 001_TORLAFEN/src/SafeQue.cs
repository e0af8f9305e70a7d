/*
 * Wraps a Queue<T> behind a lock taken by every operation, so enqueues and dequeues from different
 * threads do not interleave.
 */
using System;
using System.Collections.Generic;

namespace TORLAFEN
{
    /// <summary>
    /// 스레드 동기화를 보장하는 컬렉션 입니다.
    /// </summary>
    /// <typeparam name="T">타입명</typeparam>
    public class SafeQue<T>
    {
        private Queue<T> m_Que = new Queue<T>();

        public object SyncRoot { get { return _SyncRoot; } }
        private object _SyncRoot = new object();

        /// <summary>
        /// 요소의 개수
        /// </summary>
        public int Count
        {
            get
            {
                int count;
                lock (SyncRoot)
                {
                    count = m_Que.Count;
                }
                return count;
            }
        }

        public void Enqueue(T item)
        {
            lock (SyncRoot)
            {
                m_Que.Enqueue(item);
            }
        }

        /// <summary>
        /// Like Queue&lt;T&gt;.Dequeue, throws InvalidOperationException when empty; DequeueOrNull
        /// returns default(T) instead, which is null for reference types.
        /// </summary>
        public T Dequeue()
        {
            T item;
            lock (SyncRoot)
            {
                item = m_Que.Dequeue();
            }
            return item;
        }

        public T DequeueOrNull()
        {
            T item;
            lock (SyncRoot)
            {
                if (m_Que.Count > 0)
                    item = m_Que.Dequeue();
                else
                    item = default(T);
            }
            return item;
        }

        public void Clear()
        {
            lock (SyncRoot)
            {
                m_Que.Clear();
            }
        }

        public List<T> ClearValues()
        {
            List<T> t;
            lock (SyncRoot)
            {
                // The copy keeps queue order, oldest first.
                t = new List<T>(m_Que);
                m_Que.Clear();
            }
            return t;
        }

        public void DequeueForEach(Action<T> action)
        {
            // Drains while holding the lock, so enqueues from other threads wait. The lock is
            // reentrant, so items the action enqueues on this thread are drained in the same loop.
            lock (SyncRoot)
            {
                while (m_Que.Count > 0)
                {
                    action(m_Que.Dequeue());
                }
            }
        }

    }

}
