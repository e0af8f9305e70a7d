/*
 * A FIFO queue for use across threads: producers Enqueue under a lock and signal an
 * AutoResetEvent, and consumers wait on that event in Dequeue. CounterIn and CounterOut count
 * items added and removed since the last ClearStats.
 */
using System;
using System.Collections.Generic;
using System.Threading;
namespace TORLAFEN
{
    public class SyncQueue<T>
    {
        public int CounterIn { get; protected set; }
        public int CounterOut { get; protected set; }
        protected Queue<T> m_Queue = new Queue<T>(1000);
        protected Object SyncRoot = new Object();
        protected AutoResetEvent ev = new AutoResetEvent(false);
        public SyncQueue() { }
        /// <summary>
        /// Returns the queue length right after this item was added, read inside the lock.
        /// </summary>
        public int Enqueue(T item)
        {
            int count;
            lock (SyncRoot)
            {
                m_Queue.Enqueue(item);
                ev.Set();
                CounterIn++;
                count = m_Queue.Count;
            }
            return count;
        }
        public T Dequeue(int TimeoutMs)
        {
            // On timeout, or when another consumer emptied the queue first, the result is
            // default(T), which looks the same as a stored default value.
            if (ev.WaitOne(TimeoutMs))
                return DequeueNoWait();
            return default(T);
        }
        public T DequeueNoWait()
        {
            T val;
            lock (SyncRoot)
            {
                if (m_Queue.Count > 0)
                {
                    val = m_Queue.Dequeue();
                    CounterOut++;
                }
                else
                    val = default(T);
                // An AutoResetEvent keeps only one signal, so several Enqueue calls may wake just
                // one waiter; signalling again here lets the next waiter take the remaining items.
                if (m_Queue.Count > 0) // No DataItem should fall through ever, if there are events left
                    ev.Set();
            } // lock
            return val;
        }
        public int Count { get { return m_Queue.Count; } }
        public void Clear()
        {
            lock (SyncRoot)
            {
                m_Queue.Clear();
            }
        }
        public String GetStats()
        {
            return String.Format("Queue {0}/{1}", CounterIn, CounterOut);
        }
        public void ClearStats()
        {
            lock (SyncRoot)
            {
                CounterIn = 0;
                CounterOut = 0;
            }
        }
    }
}
