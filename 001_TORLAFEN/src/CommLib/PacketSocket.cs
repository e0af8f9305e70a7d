/*
 * Sends and receives byte packets over a connected Socket, each framed as a 4-byte length followed
 * by the body. Write builds the framed buffer with AddLength, and WriteLen pushes it out in chunks
 * of at most 64 KiB until every byte has gone. Read takes exactly four header bytes, checks the
 * length, then reads exactly that many body bytes. The asynchronous read chains DoRead and OnRead
 * through a private AsyncResult: first the header phase (OnLenRead), then the body phase
 * (OnPacketRead). Each phase re-issues receives until its buffer is full, then Complete hands the
 * result to the caller's callback.
 */
using System;
using System.Net.Sockets;
using System.IO;
using System.Threading;

namespace TORLAFEN.CommLib
{
  public class PacketSocket : IDisposable
  {
    /// <summary>
    /// Caps the bytes offered to each Send or Receive call, so a larger packet takes several calls.
    /// </summary>
    private const int MaxBuf = 1024 * 64;
    /// <summary>
    /// Read and OnLenRead reject any header length above 256 MiB or below zero.
    /// </summary>
    private const int MaxLen = 1024 * 1024 * 256;

    private Socket m_Sock;
    /// <summary>
    /// Read overwrites this with a new array on every call and returns that same array.
    /// </summary>
    private byte[] packet;
    /// <summary>
    /// Reused by every synchronous Read to hold the 4-byte length header.
    /// </summary>
    private byte[] lenbuf = new byte[sizeof(Int32)];
    /// <summary>
    /// These counters count whole packets, not bytes: one per completed Read, WriteLen or EndWrite.
    /// </summary>
    private long m_InCount;
    private long m_OutCount;

    public PacketSocket(Socket sock)
    {
      m_Sock = sock;
      Init();
    }

    public void Write(byte[] buffer)
    {
      WriteLen(AddLength(buffer));
    }

    /// <summary>
    /// The result is 4 + packet.Length bytes, with the length written little-endian by
    /// BinaryWriter. For example, a 3-byte packet becomes 7 bytes whose first four hold 3.
    /// </summary>
    private byte[] AddLength(byte[] packet)
    {
      MemoryStream mem = new MemoryStream(packet.Length + sizeof(int));
      BinaryWriter wr = new BinaryWriter(mem);
      wr.Write((Int32)packet.Length);
      wr.Write(packet, 0, packet.Length);
      var buf = mem.ToArray();
      mem.Dispose();
      return buf;
    }

    public void WriteLen(byte[] buf)
    {
      int pos = 0;
      while (pos < buf.Length)
      {
        // Send may accept fewer bytes than offered, so pos advances by what was actually sent. A
        // 100,000-byte buffer is offered as 65,536 bytes and then the remaining 34,464.
        int cnt = m_Sock.Send(buf, pos, Math.Min(MaxBuf, buf.Length - pos), SocketFlags.None);
        if (cnt == 0)
          throw new IOException("Disconnected");
        pos += cnt;
      }
      m_OutCount++;
    }

    public byte[] Read()
    {
      ReadLen(lenbuf, sizeof(Int32));

      int len = BitConverter.ToInt32(lenbuf, 0);
      if (len > MaxLen || len < 0)
        throw new IOException("Invalid packet length");

      // A zero length yields an empty array, because ReadLen's loop never runs.
      packet = new byte[len];
      ReadLen(packet, len);
      m_InCount++;
      return packet;
    }

    private void ReadLen(byte[] buf, int length)
    {
      int pos = 0;
      while (pos < length)
      {
        // Receive can return fewer bytes than requested, so this loops until length bytes are
        // filled. A return of 0 means the peer has closed the connection.
        int cnt = m_Sock.Receive(buf, pos, Math.Min(MaxBuf, length - pos), SocketFlags.None);
        if (cnt == 0)
          throw new IOException("Disconnected");
        pos += cnt;
      }
    }

    internal void Close()
    {
      try
      {
        // Any exception from Disconnect or Close is swallowed.
        if (m_Sock.Connected)
          m_Sock.Disconnect(false);
        m_Sock.Close();
      }
      catch
      {
      }
    }

    public string GetStats()
    {
      return string.Format("Rcv: {0:#,0.0}K\tWrt: {1:#,0.0}K", m_InCount / 1024.0, m_OutCount / 1024.0);
    }

    public override string ToString()
    {
      try
      {
        // If reading RemoteEndPoint throws, the exception message is returned in place of the
        // address.
        return m_Sock.RemoteEndPoint.ToString();
      }
      catch (Exception ex)
      {
        return ex.Message;
      }
    }

    #region AsyncFunctions

    void Init()
    {
    }

    public IAsyncResult BeginWrite(byte[] buf, AsyncCallback callback, Object state)
    {
      // The whole framed payload goes to a single BeginSend. The counter only rises when EndWrite
      // is called with the returned result.
      var payload = AddLength(buf);
      return m_Sock.BeginSend(payload, 0, payload.Length, SocketFlags.None, callback, state);
    }

    public void EndWrite(IAsyncResult ar)
    {

      m_Sock.EndSend(ar);
      m_OutCount++;
    }

    internal IAsyncResult BeginRead(AsyncCallback callback)
    {
      // The first phase fills a 4-byte header buffer. InternalCallback names the step to run once
      // that buffer is full.
      AsyncResult ar = new AsyncResult();
      ar.Callback = callback;
      ar.Buffer = new byte[sizeof(Int32)];
      ar.BufPos = 0;
      ar.InternalCallback = OnLenRead;
      DoRead(ar);
      return ar;
    }

    private void OnLenRead(IAsyncResult ar)
    {
      AsyncResult res = (AsyncResult)ar;
      int length = BitConverter.ToInt32(res.Buffer, 0);
      if (length > MaxLen || length < 0)
      {
        res.Exception = new IOException("Invalid packet length");
        res.Complete();
        return;
      }
      // A zero length completes at once with an empty buffer, without issuing a receive for zero
      // bytes.
      if (length == 0)
      {
        res.Buffer = new byte[length];
        res.BufPos = 0;
        res.Complete();
        return;
      }
      // Switches to the body phase by installing a fresh buffer, resetting the position and
      // changing the next step.
      res.Buffer = new byte[length];
      res.BufPos = 0;
      res.InternalCallback = OnPacketRead;
      DoRead(res);
    }

    private void OnPacketRead(IAsyncResult ar)
    {
      AsyncResult res = (AsyncResult)ar;
      res.Complete();
    }

    private void DoRead(AsyncResult ar)
    {
      try
      {
        // Asks for at most 64 KiB of what remains of the buffer. If the receive cannot be started,
        // the result completes with that exception.
        m_Sock.BeginReceive(ar.Buffer, ar.BufPos, Math.Min(ar.Buffer.Length - ar.BufPos, PacketSocket.MaxBuf),
          SocketFlags.None, new AsyncCallback(OnRead), ar);
      }
      catch (Exception ex)
      {
        ar.Exception = ex;
        ar.Complete();
        return;
      }
    }

    private void OnRead(IAsyncResult ar)
    {
      AsyncResult res = ar.AsyncState as AsyncResult;
      try
      {
        int cnt = m_Sock.EndReceive(ar);
        if (cnt == 0)
        {
          res.Exception = new IOException("Disconnected");
          res.Complete();
          return;
        }
        res.BufPos += cnt;
        // A partial receive re-issues DoRead. Only a full buffer moves on to the phase callback,
        // and any exception that callback throws is caught below.
        if (res.BufPos < res.Buffer.Length)
        {
          DoRead(res);
          return;
        }
        res.InternalCallback(res);
      }
      catch (Exception ex)
      {
        res.Exception = ex;
        res.Complete();
      }
    }

    /// <summary>
    /// This does not wait for completion. It returns Buffer, or throws the stored Exception, as
    /// they stand, so call it once Complete has run, for example inside the callback.
    /// </summary>
    public byte[] EndRead(IAsyncResult ar)
    {
      AsyncResult res = ar as AsyncResult;
      if (res.Exception != null)
        throw res.Exception;
      return res.Buffer;
    }

    /// <summary>
    /// AsyncState and AsyncWaitHandle both return null, so completion can only be observed through
    /// Callback.
    /// </summary>
    class AsyncResult : IAsyncResult, IDisposable
    {
      public Exception Exception;
      public byte[] Buffer;
      public int BufPos = 0;
      public AsyncCallback Callback;
      private volatile bool m_completed = false;
      public AsyncCallback InternalCallback;
      bool m_sync = true;
      public object AsyncState
      {
        get { return null; }
      }

      public WaitHandle AsyncWaitHandle
      {
        get { return null; }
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
        // The flag makes the callback run at most once. Callback must be set, because it is
        // invoked unconditionally.
        if (!m_completed)
        {
          m_completed = true;
          Callback(this);
          Callback = null;
        }
      }

      public void Dispose()
      {
      }
    }

    public void Dispose()
    {
    }

    internal void DropQueue()
    {
    }
    #endregion
  }
}
