/*
 * Frames byte packets as a 4-byte length plus body over any Stream. Received bytes collect in
 * m_RcvBuf, so one stream read may yield several packets or only part of one. Decode appends new
 * bytes and tries to cut out one packet, and both Read and BeginRead try the already-buffered
 * bytes before reading the stream again. Writers are serialised by m_inWrite under lock(this):
 * BeginWrite queues its request while a write is running, and CheckQueue starts the next queued
 * write or releases m_WriteLock. The synchronous Write waits on that lock. Results complete
 * through a private AsyncResult whose event lets EndRead and EndWrite block.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Threading;

namespace TORLAFEN.CommLib
{
  /// <summary>
  /// This class is used to communicate with RPC service.
  /// </summary>
  public class PacketStream : IDisposable
  {
    /// <summary>
    /// This is the chunk size for every stream read and write, and the starting capacity of the
    /// receive buffer.
    /// </summary>
    private const int bufsize = 1024 * 16;
    /// <summary>
    /// A decoded length outside 0..MaxSize throws InvalidDataException.
    /// </summary>
    private const int MaxSize = 1024 * 1024 * 256; // 256M

    private Stream m_Stream;
    /// <summary>
    /// Holds bytes received but not yet consumed, with Position marking where the unread data
    /// starts.
    /// </summary>
    private MemoryStream m_RcvBuf = new MemoryStream(bufsize);
    /// <summary>
    /// Signalled while no write runs and reset while one is in progress.
    /// </summary>
    private ManualResetEvent m_WriteLock = new ManualResetEvent(true);
    private byte[] m_buffer = new byte[bufsize];
    /// <summary>
    /// Holds BeginWrite requests waiting for the current write, and is touched only under
    /// lock(this).
    /// </summary>
    private Queue<AsyncResult> m_Queue = new Queue<AsyncResult>();
    private long m_InCount;
    private bool m_inWrite;
    private long m_OutCount;

    class AsyncResult : IAsyncResult, IDisposable
    {
      public Exception Exception;
      public byte[] Buffer;
      public int BufPos = 0;
      public AsyncCallback Callback;
      /// <summary>
      /// Complete sets this event. Dispose closes it and sets it to null, so each result can be
      /// ended only once.
      /// </summary>
      public ManualResetEvent WaitHandle = new ManualResetEvent(false);
      private volatile bool m_completed = false;
      private bool m_sync = true;
      public object AsyncState
      {
        get { return null; }
      }

      public WaitHandle AsyncWaitHandle
      {
        get { return WaitHandle; }
      }

      public bool CompletedSynchronously
      {
        get
        {
          return m_sync;
        }
        set
        {
          m_sync &= value;
        }
      }

      public bool IsCompleted
      {
        get { return m_completed; }
      }

      public void Complete()
      {
        if (!m_completed)
        {
          m_completed = true;
          // The event is set before the callback runs, so a callback that calls EndRead or
          // EndWrite does not block.
          if (WaitHandle != null)
            WaitHandle.Set();
          Callback(this);
          Callback = null;
        }
      }

      public void Dispose()
      {
        WaitHandle.Dispose();
        WaitHandle = null;
      }
    }

    public PacketStream(Stream stream)
    {
      m_Stream = stream;
    }

    public IAsyncResult BeginRead(AsyncCallback callback)
    {
      AsyncResult asyncRead = new AsyncResult();
      asyncRead.Callback = callback;

      // First checks for a packet already buffered. If one is there, the result completes on the
      // caller's thread without touching the stream.
      asyncRead.Buffer = Decode(null, 0);
      if (asyncRead.Buffer != null)
      {
        asyncRead.Complete();
      }
      else
      {
        m_Stream.BeginRead(m_buffer, 0, bufsize, new AsyncCallback(OnRead), asyncRead);
      }

      return asyncRead;
    }

    private void OnRead(IAsyncResult ar)
    {
      AsyncResult asyncRead = (AsyncResult)ar.AsyncState;
      asyncRead.CompletedSynchronously = ar.CompletedSynchronously;
      byte[] result = null;
      try
      {
        int cnt = m_Stream.EndRead(ar);
        if (cnt == 0)
        {
          // A zero-byte read means end of stream.
          asyncRead.Exception = new EndOfStreamException("Connection closed");
          asyncRead.Complete();
          return;
        }
        result = Decode(m_buffer, cnt);
        // An incomplete packet leads to another read. If CanRead is false, the result completes
        // with a null Buffer and no Exception.
        if (result == null && m_Stream.CanRead)
        {
          m_Stream.BeginRead(m_buffer, 0, bufsize, new AsyncCallback(OnRead), asyncRead);
          return;
        }
      }
      catch (Exception ex)
      {
        asyncRead.Exception = ex;
      }
      // After an exception, result is still null, so the caller sees Exception set and Buffer
      // null.
      asyncRead.Buffer = result;
      asyncRead.Complete();
    }

    public byte[] EndRead(IAsyncResult ar)
    {
      AsyncResult asyncRead = (AsyncResult)ar;
      // Blocks until completion, then disposes the result.
      asyncRead.WaitHandle.WaitOne();
      asyncRead.Dispose();
      if (asyncRead.Exception != null)
        throw asyncRead.Exception;
      return asyncRead.Buffer;
    }

    public byte[] Read()
    {
      byte [] ret = Decode(null, 0);
      if (ret != null)
        return ret;

      // Each pass reads one chunk and recurses until a packet is complete. A 40,000-byte packet,
      // 40,004 bytes framed, arriving whole takes reads of 16,384, 16,384 and 7,236 bytes.
      int readCnt = m_Stream.Read(m_buffer, 0, bufsize);
      if (readCnt == 0)
        throw new EndOfStreamException("Connection closed");

      ret = Decode(m_buffer, readCnt);
      if(ret == null)
        return Read();

      return ret;
    }

    private byte[] Decode(byte[] buf, int size)
    {
      byte[] ret = null;
      // The start position is saved so that an incomplete packet can be rewound and reread later.
      long pos = m_RcvBuf.Position;
      if (size > 0)
      {
        // append new packet to the end of the buffer
        m_RcvBuf.Seek(0, SeekOrigin.End);
        // New bytes go at the end, and Position is restored, so the unread data is left in place.
        m_RcvBuf.Write(buf, 0, size);
        m_RcvBuf.Position = pos;
      }

      BinaryReader rd = new BinaryReader(m_RcvBuf);
      // With fewer than four unread bytes, nothing is consumed and null is returned.
      if ((m_RcvBuf.Length - m_RcvBuf.Position) >= sizeof(Int32))
      {
        Int32 len = rd.ReadInt32();
        if (len < 0 || len > MaxSize)
          throw new InvalidDataException();

        // Length 0 gives an empty array rather than null, which keeps "zero-length packet" apart
        // from "need more data".
        if(len == 0)
          ret = new byte[0];
        else if ((m_RcvBuf.Length - m_RcvBuf.Position) >= len)
        {
          // If the body is incomplete, the else branch rewinds to before the header so the next
          // call rereads it.
          ret = rd.ReadBytes(len);
          m_InCount += len;
        }
        else
          m_RcvBuf.Position = pos;
      }

      // cleanup
      if (m_RcvBuf.Position == m_RcvBuf.Length && m_RcvBuf.Length > 0)
        m_RcvBuf = new MemoryStream(bufsize);
      else if (m_RcvBuf.Length > (bufsize * 16) && m_RcvBuf.Position > (m_RcvBuf.Length / 2))
      {
        // When everything has been consumed, the preceding branch replaces the stream with an
        // empty one. Otherwise, once the buffer exceeds 256 KiB and more than half has been read,
        // the unread tail is copied into a new stream. For example, Length 300,000 at Position
        // 200,000 copies 100,000 bytes into a stream with capacity 116,384, positioned at 0.
        byte [] t = rd.ReadBytes((int)(m_RcvBuf.Length - m_RcvBuf.Position));
        m_RcvBuf = new MemoryStream(t.Length + bufsize);
        m_RcvBuf.Write(t, 0, t.Length);
        m_RcvBuf.Position = 0;
      }

      return ret;
    }

    public IAsyncResult BeginWrite(byte[] packet, AsyncCallback callback)
    {
      MemoryStream mem = new MemoryStream(packet.Length + sizeof(int));
      BinaryWriter wr = new BinaryWriter(mem);
      wr.Write((Int32)packet.Length);
      wr.Write(packet, 0, packet.Length);
      byte[] buf = mem.ToArray();
      mem.Dispose();

      m_OutCount += packet.Length;
      AsyncResult ar = new AsyncResult();
      ar.Callback = callback;
      ar.Buffer = buf;
      // Either queues the request behind a running write, or claims the writer role and resets the
      // lock. The send itself starts outside the lock.
      lock (this)
      {
        if (m_inWrite)
        {
          m_Queue.Enqueue(ar);
          return ar;
        }
        else
        {
          m_inWrite = true;
          m_WriteLock.Reset();
        }
      }

      SendBufferPortion(ar);
      return ar;
    }

    private void SendBufferPortion(AsyncResult ar)
    {
      // BufPos moves forward before BeginWrite so that OnWrite can tell whether more chunks
      // remain.
      int cnt = Math.Min(bufsize, ar.Buffer.Length - ar.BufPos);
      ar.BufPos += cnt;
      m_Stream.BeginWrite(ar.Buffer, ar.BufPos - cnt, cnt, new AsyncCallback(OnWrite), ar);
    }

    private void OnWrite(IAsyncResult ar)
    {
      AsyncResult asyncWrite = (AsyncResult)ar.AsyncState;
      asyncWrite.CompletedSynchronously = ar.CompletedSynchronously;
      try
      {
        m_Stream.EndWrite(ar);
        if (asyncWrite.BufPos < asyncWrite.Buffer.Length)
        {
          SendBufferPortion(asyncWrite);
          return;
        }
        asyncWrite.Complete();
        // After completing, this either starts the next queued write or releases the writer role.
        CheckQueue();
      }
      catch (Exception ex)
      {
        // On failure, the writer state is cleared and the queue is copied out under the lock. The
        // current write and every queued write are then failed with the same exception outside the
        // lock.
        AsyncResult[] dropped = new AsyncResult[0];
        try
        {
          lock (this)
          {
            m_inWrite = false;
            dropped = m_Queue.ToArray();
            m_Queue.Clear();
            m_WriteLock.Set();
          }
        }
        catch { }
        asyncWrite.Exception = ex;
        asyncWrite.Complete();
        foreach (AsyncResult queued in dropped)
        {
          queued.Exception = ex;
          queued.Complete();
        }
      }
    }

    private void CheckQueue()
    {
      AsyncResult dequeued = null;
      lock (this)
      {
        if (m_Queue.Count == 0)
        {
          m_inWrite = false;
          m_WriteLock.Set();
          return;
        }
        dequeued = m_Queue.Dequeue();
      }
      // m_inWrite stays true, so the role passes straight to the dequeued write.
      SendBufferPortion(dequeued);
    }

    public void EndWrite(IAsyncResult ar)
    {
      AsyncResult asyncWrite = (AsyncResult)ar;
      asyncWrite.AsyncWaitHandle.WaitOne();
      asyncWrite.Dispose();
      if (asyncWrite.Exception != null)
        throw asyncWrite.Exception;
    }

    public void Write(byte[] packet)
    {
      MemoryStream mem = new MemoryStream(packet.Length + sizeof(int));
      BinaryWriter wr = new BinaryWriter(mem);
      wr.Write((Int32)packet.Length);
      wr.Write(packet, 0, packet.Length);
      byte [] buf = mem.ToArray();
      mem.Dispose();

      while (true)
      {
        // Waits up to one minute. After waking, the flag is checked again under the lock, because
        // another writer may have claimed it first, in which case the loop waits again.
        if (!m_WriteLock.WaitOne(TimeSpan.FromMinutes(1), true))
          throw new IOException("Stream.Write timed out");

        lock (this)
        {
          if (m_inWrite)
            continue;
          m_inWrite = true;
          m_WriteLock.Reset();
          break;
        }
      }

      try
      {
        int pos = 0;
        while (pos < buf.Length)
        {
          int cnt = Math.Min(bufsize, buf.Length - pos);
          m_Stream.Write(buf, pos, cnt);

          pos += cnt;
        }
        m_OutCount += buf.Length;
      }
      finally
      {
        // Runs even if a write threw, so the writer role is always released or handed to a queued
        // BeginWrite.
        CheckQueue();
      }
    }

    public void Close()
    {
      m_Stream.Close();
    }

    public void Dispose()
    {
      m_Stream.Dispose();
      m_RcvBuf.Dispose();
    }

    public string GetStats()
    {
      return string.Format("Rcv: {0:#,0.0}K\tWrt: {1:#,0.0}K\tQue: {2}", m_InCount / 1024.0, m_OutCount / 1024.0, m_Queue.Count);
    }

    internal void DropQueue()
    {
      lock (this)
      {
        // Waiting writes are removed without being completed, so their callbacks do not run.
        m_Queue.Clear();
      }
    }
  }
}
