/*
 * Wraps a connected Socket in a ProtoSocket and turns it into a message channel that reads TInput
 * objects and writes TOutput objects. Reading runs either as a chain of async BeginRead callbacks
 * (StartAsync) or on a dedicated background thread (StartSync). Each non-null message goes to
 * OnNewMessage, while a null read is counted as a keep-alive. Every write path takes the monitor
 * on m_Stream, so data writes and keep-alive writes never overlap. Any stream failure goes to
 * Close, which sets m_Closed once, closes the stream and raises OnDisconnected. CheckTimeout
 * compares LastRead and LastWrite against Timeout so a caller can detect a silent peer.
 */
using System;
using System.Threading;
using System.Net.Sockets;
using System.Diagnostics;
using ProtoSharp.Core;

namespace TORLAFEN.CommLib {
  /// <summary>
  /// use TraceSource bool to listen to System.Net for networking trace
  /// </summary>
  public class ProtoClient<TInput, TOutput> : IDisposable where TInput : class, new() {
    public delegate void ClientHandler<T> ( ProtoClient<TInput, TOutput> client, T item );
    public event ClientHandler<TInput> OnNewMessage;
    public event ClientHandler<Exception> OnDisconnected;
    /// <summary>
    /// Shared by all readers and writers; writers lock on this object, so it also serves as the
    /// write mutex.
    /// </summary>
    protected readonly ProtoSocket m_Stream;
    readonly Socket m_Sock;
    string m_Host, m_Name = "Unknown";
    /// <summary>
    /// Volatile so the reader thread and read callbacks see a Close made on another thread without
    /// extra locking.
    /// </summary>
    volatile bool m_Closed;
    int m_rKeepAlive, m_wKeepAlive;
    DateTime m_LastRead = DateTime.UtcNow, m_LastWrite = DateTime.UtcNow;

    /// <summary>
    /// Default inactivity limit used by the parameterless CheckTimeout.
    /// </summary>
    public TimeSpan Timeout = TimeSpan.FromSeconds ( 300.0 );
    public string Host { get { return m_Host; } }
    public string Name { get { return m_Name; } }
    /// <summary>
    /// since Socket.Connected doesn't work, use Close / OnDisconnected for updated status
    /// </summary>
    public bool Closed { get { return m_Closed; } }
    public DateTime LastRead { get { return m_LastRead; } }
    public DateTime LastWrite { get { return m_LastWrite; } }
    public override string ToString ( ) { return Name; }
    public string GetStats ( ) { return m_Stream.GetStats ( ); }

    public ProtoClient ( Socket sock ) {
      m_Sock = sock;
      // Turns off Nagle batching so small messages are sent at once.
      sock.NoDelay = true;
      // Name defaults to the peer endpoint; call SetLocalName afterward to label the client by its
      // own endpoint instead.
      SetRemoteName ( );
      m_Stream = new ProtoSocket ( new PacketSocket ( sock ) );
    }

    public void SetRemoteName ( ) {
      // Host keeps only the IP address, while Name is the endpoint text including the port.
      m_Host = ( m_Sock.RemoteEndPoint as System.Net.IPEndPoint ).Address.ToString ( );
      m_Name = m_Sock.RemoteEndPoint.ToString ( );
    }

    public void SetLocalName ( ) {
      m_Host = ( m_Sock.LocalEndPoint as System.Net.IPEndPoint ).Address.ToString ( );
      m_Name = m_Sock.LocalEndPoint.ToString ( );
    }

    /// <summary>
    /// Only starts the first BeginRead; OnRead re-arms each following read itself, so this must be
    /// called once.
    /// </summary>
    public void StartAsync ( ) { ReadLoopAsync ( ); }
    public void StartSync ( ) { StartSync ( m_Host ); }

    public void StartSync ( string name ) {
      // The name only labels the reader thread; it is a background thread so it does not keep the
      // process alive.
      new Thread ( new ThreadStart ( ReadLoop ) ) {
        Name = string.Format ( "Reader {0}", name ),
        IsBackground = true
      }.Start ( );
    }

    public void Stop ( ) {
      // Exceptions from closing the stream or from OnDisconnected handlers are swallowed here.
      try { Close ( new Exception ( "app request" ) ); }
      catch { }
    }

    public void WriteSync ( TOutput item ) {
      if ( m_Closed ) return;
      try {
        Trace ( 1, "{0} Begin WriteSync\t{1}", Name, item );
        // Retries forever in one-second slices, tracing each miss, so the call returns only after
        // the write has run or thrown.
        while ( true ) { // attempt to lock, if trying again fails, timeout to release sync thread
          if ( Monitor.TryEnter ( m_Stream, TimeSpan.FromSeconds ( 1.0 ) ) ) {
            try { m_Stream.Write ( item ); }
            finally { Monitor.Exit ( m_Stream ); }
            // Updated only after a successful Write; a failed write leaves LastWrite unchanged and
            // goes to Close.
            m_LastWrite = DateTime.UtcNow;
            break;
          } else Trace ( 1, "{0} WriteSync locked, retrying\t{1}", Name, item );
        }
        Trace ( 5, "{0} End WriteSync", Name );
      } catch ( Exception e ) {
        Trace ( 1, "{0} WriteSync {1}", Name, e );
        Close ( e );
      }
    }


    void ReadLoopAsync ( ) {
      if ( m_Closed ) return;
      Trace ( 18, "{0} ReadLoop - Enter", Name );
      try {
        Trace ( 6, "{0} BeginRead", Name );
        // OnRead is the callback and calls back into this method, forming the read loop without a
        // thread per client.
        m_Stream.BeginRead ( ( OnRead ) );
      } catch ( Exception e ) { Close ( e ); }
      Trace ( 18, "{0} ReadLoop - Exit ", Name );
    }

    void OnRead ( IAsyncResult ar ) {
      TInput pack = default ( TInput );
      try {
        pack = m_Stream.EndRead<TInput> ( ar );
        m_LastRead = DateTime.UtcNow;
        if ( pack != null ) Trace ( 2, "{0} EndRead\t{1}\t{2}", Name, ar.CompletedSynchronously, pack );
        else Trace ( 10, "{0} EndRead\t{1}\tKeepAlive {2}", Name, ar.CompletedSynchronously, ++m_rKeepAlive );
      } catch ( Exception e ) { Close ( e ); return; }
      // This check stops dispatch when another thread closed the client while the read was
      // pending.
      if ( m_Closed ) return;
      if ( pack != null ) {
        try {
          // Handler exceptions are logged and reading continues; only stream errors close the
          // client.
          if ( OnNewMessage != null ) OnNewMessage ( this, pack );
          else Log.WriteLine ( "{0} Message {1} discarded", Name, pack );
        } catch ( Exception exc ) { Log.WriteLine ( Severity.Err, "{0} Error processing message {1} : {2}", Name, exc, pack ); }
      }
      // Re-arms the next read; the chain ends once m_Closed is set, since ReadLoopAsync then
      // returns at once.
      ReadLoopAsync ( );
    }

    void ReadLoop ( ) {
      while ( !m_Closed ) {
        // A read error calls Close, which sets m_Closed and ends the loop at the next check.
        try {
          // Blocks until a message or keep-alive arrives; a null item is counted as a keep-alive.
          TInput item = m_Stream.Read<TInput> ( );
          // The read may return after a Close from another thread; breaking here avoids
          // dispatching on a closed client.
          if ( m_Closed ) break;
          m_LastRead = DateTime.UtcNow;
          if ( item != null ) {
            Trace ( 2, "{0} Read\t{1}", Name, item );
            try { if ( OnNewMessage != null ) OnNewMessage ( this, item ); else Log.WriteLine ( "{0} Message {1} discarded", Name, item ); }
            catch ( Exception exc ) { Log.WriteLine ( Severity.Err, "{0} Error processing message {1} : {2}", Name, exc, item ); }
          } else Trace ( 10, "{0} Read\t{1}\tKeepAlive", Name, ++m_rKeepAlive );
        } catch ( Exception e ) { Close ( e ); }
      }
    }

    public void Close ( string msg ) { Close ( new Exception ( msg ) ); }
    void Close ( Exception ex ) {
      // The lock makes check-and-set atomic, so when several threads fail at once only the first
      // proceeds and OnDisconnected fires once.
      lock ( this ) {
        if ( m_Closed ) return;
        m_Closed = true;
      }
      Trace ( 16, "{0} Closing {1}", Name, ex );
      try { m_Stream.Close ( ); }
      catch { }
      // Runs on whichever thread hit the failure, outside the lock.
      if ( OnDisconnected != null ) OnDisconnected ( this, ex );
    }

    /// <summary>
    /// EndWrite is the completion callback; it records LastWrite and closes on error.
    /// </summary>
    public void WriteAsync ( TOutput item ) { BeginWrite ( item, EndWrite ); }

    public void BeginWrite ( TOutput item, AsyncCallback callback ) {
      if ( m_Closed ) return;
      try {
        Trace ( 1, "{0} BeginWrite\t{1}", Name, item );
        // Same retry scheme as WriteSync, but only the start of the write is under the lock;
        // completion is reported to callback.
        while ( true ) { // attempt to lock, if trying again fails, timeout to release sync thread
          if ( Monitor.TryEnter ( m_Stream, TimeSpan.FromSeconds ( 1.0 ) ) ) {
            try { m_Stream.BeginWrite ( item, callback ); break; }
            finally { Monitor.Exit ( m_Stream ); }
          } else Trace ( 1, "{0} Write timeout, retrying\t{1}", Name, item );
        }
      } catch ( Exception e ) {
        Trace ( 1, "{0} BeginWrite {1}", Name, e );
        Close ( e );
      }
    }

    public void EndWrite ( IAsyncResult ar ) {
      try {
        m_Stream.EndWrite ( ar ); m_LastWrite = DateTime.UtcNow;
        Trace ( 5, "{0} EndWrite\t{1}", Name, ar.CompletedSynchronously );
      } catch ( Exception e ) {
        Trace ( 5, "{0} OnWrite {1}", Name, e );
        Close ( e );
      }
    }

    /// <summary>
    /// Unlike Close, this neither sets Closed nor raises OnDisconnected.
    /// </summary>
    public void Dispose ( ) {
      try { m_Stream.Dispose ( ); }
      catch { }
    }

    public void SetCryptoProvider ( System.Security.Cryptography.SymmetricAlgorithm alg ) {
      m_Stream.SetCryptoProvider ( alg );
    }
    #region keep alive
    public void WriteKeepAliveSync ( ) {
      if ( m_Closed ) return;
      try {
        Trace ( 9, "{0} WriteKeepAliveSync {1}", Name, ++m_wKeepAlive );
        // Waits only one millisecond: if another thread holds the stream it is already sending
        // data, so the keep-alive is dropped instead of queued.
        if ( Monitor.TryEnter ( m_Stream, TimeSpan.FromMilliseconds ( 1.0 ) ) ) { // other threads can write data anyway
          try { m_Stream.WriteKeepAliveSync ( ); Trace ( 13, "{0} EndWriteKeepAliveSync", Name ); }
          finally { Monitor.Exit ( m_Stream ); }
          m_LastWrite = DateTime.UtcNow;
        } else Trace ( 9, "{0} WriteKeepAliveSync discarded", Name, m_wKeepAlive );
      } catch ( Exception e ) {
        Trace ( 9, "{0} WriteKeepAliveSync {1}", Name, e );
        Close ( e );
      }
    }

    public void WriteKeepAlive ( ) {
      if ( m_Closed ) return;
      try {
        Trace ( 9, "{0} WriteKeepAlive {1}", Name, ++m_wKeepAlive );
        if ( Monitor.TryEnter ( m_Stream, TimeSpan.FromMilliseconds ( 1.0 ) ) ) { // other threads can write data anyway
          try { m_Stream.WriteKeepAlive ( OnWriteKeepAlive ); }
          finally { Monitor.Exit ( m_Stream ); }
        } else Trace ( 9, "{0} WriteKeepAlive discarded", Name, m_wKeepAlive );
      } catch ( Exception e ) {
        Trace ( 9, "{0} WriteKeepAlive {1}", Name, e );
        Close ( e );
      }
    }

    /// <summary>
    /// Completion of WriteKeepAlive; LastWrite moves only once the keep-alive write finishes.
    /// </summary>
    void OnWriteKeepAlive ( IAsyncResult ar ) {
      try {
        m_Stream.EndWrite ( ar ); m_LastWrite = DateTime.UtcNow;
        Trace ( 13, "{0} EndWriteKeepAlive\t{1}", Name, ar.CompletedSynchronously );
      } catch ( Exception e ) {
        Trace ( 13, "{0} OnWriteKeepAlive {1}", Name, e );
        Close ( e );
      }
    }
    #endregion
    #region Tracing

    int _TraceLevel = 0;

    /// <summary>
    /// This ensures tracing from System.Net namespace is triggered only if Enabled
    /// </summary>
    public class NetFilter : TraceFilter {
      public static bool Enabled;
      /// <summary>
      /// Runs on first use of NetFilter, such as the TraceLevel setter, and attaches this filter to
      /// the "System.Net" listener of mySource if one is configured; errors are ignored.
      /// </summary>
      static NetFilter ( ) {
        try {
          if ( mySource != null && mySource.Listeners [ "System.Net" ] != null )
            mySource.Listeners [ "System.Net" ].Filter = new ProtoClient<TInput, TOutput>.NetFilter ( );
        } catch ( Exception ) { }
      }

      /// <summary>
      /// Ignores all event details and passes or blocks everything by the single shared Enabled
      /// flag.
      /// </summary>
      public override bool ShouldTrace ( TraceEventCache cache,
        string source, TraceEventType eventType, int id,
        string formatOrMessage, object [] args, object data1,
        object [] data ) { return Enabled; }
    }

    public int TraceLevel {
      get { return _TraceLevel; }
      set {
        _TraceLevel = value;
        // Bit 0x20 (32) switches System.Net tracing; Enabled is static, so the last client to set
        // TraceLevel decides it for all clients with the same type arguments.
        NetFilter.Enabled = ( value & 0x20 ) > 0;
      }
    }

    static readonly TraceSource mySource = new TraceSource ( "TORLAFEN.CommLib" );
    void Trace ( int level, string format, params object [] args ) {
      // Every bit of level must be set in TraceLevel: level 18 (16+2) prints when TraceLevel is
      // 0x12 or 0x3F, but not 0x10.
      if ( ( level & TraceLevel ) == level ) {
        Log.WriteLine ( format, args );
        mySource.TraceInformation ( format, args );
      }
    }

    public string GetDnsName ( ) {
      try {
        // Does a blocking reverse DNS lookup; on failure returns the host plus the error text
        // instead of throwing.
        return m_Host != null ? System.Net.Dns.GetHostEntry ( m_Host ).HostName : "Not connected";
      } catch ( Exception e ) { return m_Host + ":" + e.Message; }
    }
    #endregion

    public bool CheckTimeout ( ) { return CheckTimeout ( Timeout ); }
    public bool CheckTimeout ( TimeSpan period ) {
      // With Timeout of 300 s, a last read 301 s ago logs a read timeout and returns true; a
      // closed client always returns false.
      if ( !Closed ) {
        var time = DateTime.UtcNow - period;
        if ( LastRead < time ) Log.WriteLine ( "{0} Read Timeout", Name );
        else if ( LastWrite < time ) Log.WriteLine ( "{0} Write Timeout", Name );
        else return false;
        // Resets both stamps so the same stale period is not reported again on the next check.
        m_LastWrite = m_LastRead = DateTime.UtcNow;
        return true;
      }
      return false;
    }
  }
}
