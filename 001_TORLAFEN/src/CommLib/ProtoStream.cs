/*
 * Sends and receives objects by serialising them with Serializer, optionally encrypting the bytes,
 * and passing them through a PacketStream as one packet each. Reads reverse this, decrypting
 * before deserialising. A zero-length packet serves as a keep-alive: WriteKeepAlive sends one, and
 * a null or empty packet read back becomes null instead of an object.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using TORLAFEN.Protocol;

namespace TORLAFEN.CommLib
{
  public class ProtoStream : IDisposable
  {
    private PacketStream m_Stream;
    private ICryptoTransform m_encryptor;
    private ICryptoTransform m_decryptor;
    /// <summary>
    /// This shared empty array is sent without encryption, so it always arrives as an empty packet.
    /// </summary>
    private static byte [] ping = new byte [0];

    public ProtoStream(PacketStream stream)
    {
      m_Stream = stream;
    }

    public T Read<T>() where T : class, new()
    {
      byte [] buffer = m_Stream.Read();
      // Keep-alive packets therefore show up as a null result.
      if (buffer != null && buffer.Length > 0)
        return Serializer.Deserialize<T>(Decrypt(buffer));
      else
        return null;
    }

    public IAsyncResult BeginRead(AsyncCallback callback)
    {
      // This returns the raw packet. Decryption and deserialisation happen only in EndRead<T>.
      return m_Stream.BeginRead(callback);
    }

    public T EndRead<T>(IAsyncResult ar) where T : class, new()
    {
      byte[] buffer = m_Stream.EndRead(ar);
      if (buffer != null && buffer.Length > 0)
        return Serializer.Deserialize<T>(Decrypt(buffer));
      else
        return null;
    }

    private byte[] Decrypt(byte[] src)
    {
      // Without a provider, bytes pass through unchanged. SetCryptoProvider sets both transforms
      // together, so both directions switch at once.
      if (m_decryptor != null)
      {
        MemoryStream ms = new MemoryStream(src);
        CryptoStream cs = new CryptoStream(ms, m_decryptor, CryptoStreamMode.Read);
        MemoryStream ret = new MemoryStream();
        cs.CopyTo(ret);
        return ret.ToArray();
      }
      return src;
    }

    private byte[] Encrypt(byte[] data)
    {
      if (m_encryptor != null)
      {
        MemoryStream ms = new MemoryStream();
        CryptoStream cs = new CryptoStream(ms, m_encryptor, CryptoStreamMode.Write);
        cs.Write(data, 0, data.Length);
        // FlushFinalBlock writes the final padded block, and without it the last block would be
        // missing from ms.
        cs.FlushFinalBlock();
        return ms.ToArray();
      }
      return data;
    }

    public void SetCryptoProvider(SymmetricAlgorithm provider)
    {
      m_encryptor = provider.CreateEncryptor();
      m_decryptor = provider.CreateDecryptor();
    }

    public void Write<T>(T item)
    {
      byte[] data = Encrypt(Serializer.Serialize<T>(item));
      m_Stream.Write(data);
    }

    public IAsyncResult BeginWrite<T>(T item, AsyncCallback callback)
    {
      byte[] data = Encrypt(Serializer.Serialize<T>(item));
      return m_Stream.BeginWrite(data, callback);
    }

    public void EndWrite(IAsyncResult ar)
    {
      m_Stream.EndWrite(ar);
    }

    public void Close()
    {
      m_Stream.Close();
    }

    public void Dispose()
    {
      m_Stream.Dispose();
    }

    internal IAsyncResult WriteKeepAlive(AsyncCallback callback)
    {
      return m_Stream.BeginWrite(ping, callback);
    }

    internal void WriteKeepAliveSync()
    {
      m_Stream.Write(ping);
    }

    public string GetStats()
    {
      return m_Stream.GetStats();
    }

    public void DropQueue()
    {
      m_Stream.DropQueue();
    }
  }
}
