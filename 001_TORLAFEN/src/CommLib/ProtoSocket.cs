/*
 * Wraps a PacketSocket so callers exchange typed messages instead of raw packets. Outgoing items
 * are serialized by Serializer, optionally encrypted, then written as one byte array. Incoming
 * packets go the reverse way, decrypted and then deserialized. Encryption stays off until
 * SetCryptoProvider is called, after which both directions use transforms from that one algorithm,
 * so the peer must switch at the same point.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;

using TORLAFEN.Data;

using TORLAFEN.Protocol;

namespace TORLAFEN.CommLib {
	public class ProtoSocket: IDisposable {
		PacketSocket m_Socket;
		ICryptoTransform m_encryptor;
		ICryptoTransform m_decryptor;

		public ProtoSocket( PacketSocket socket ) {
			m_Socket = socket;
		}

		/// <summary>
		/// A null or zero-length packet, such as the empty ping this class sends, yields null
		/// rather than a deserialized object.
		/// </summary>
		public T Read<T>() where T : class, new() {
			byte[] buff = m_Socket.Read();
			if (buff != null && buff.Length > 0) {
				return Serializer.Deserialize<T>(Decrypt(buff));
			}
			return null;
		}

		public IAsyncResult BeginRead( AsyncCallback callback ) {
			return m_Socket.BeginRead( callback );
		}

		public T EndRead<T>( IAsyncResult ar ) where T : class, new() {
			byte[] buff = m_Socket.EndRead( ar );
			if (buff != null && buff.Length > 0) {
				return Serializer.Deserialize<T>(Decrypt(buff));
			}
			return null;
		}

		byte[] Decrypt(byte[] src) {
            if (m_decryptor==null) {
                return src;
            }
			MemoryStream ms = new MemoryStream(src);
			CryptoStream cs = new CryptoStream(ms, m_decryptor, CryptoStreamMode.Read);
			MemoryStream buff = new MemoryStream();
			cs.CopyTo(buff);
			return buff.ToArray();
		}

        byte[] Encrypt (byte[] data) {
            if (m_encryptor == null) {
                return data;
            }
			MemoryStream ms = new MemoryStream();
			CryptoStream cs = new CryptoStream(ms, m_encryptor, CryptoStreamMode.Write);
			cs.Write(data, 0, data.Length );
			// FlushFinalBlock writes the last padded block; without it the tail of data stays
			// buffered and the output is cut short.
			cs.FlushFinalBlock();
			return ms.ToArray();
        }

		public void SetCryptoProvider( SymmetricAlgorithm provider ) {
			m_encryptor = provider.CreateEncryptor();
			m_decryptor = provider.CreateDecryptor();
		}

		public void Write<T>( T item ) {
			m_Socket.Write( Encrypt( Serializer.Serialize<T>( item ) ) );
		}

		public IAsyncResult BeginWrite<T> (T item, AsyncCallback callback) {
			return m_Socket.BeginWrite( Encrypt( Serializer.Serialize<T>(item) ), callback, this );
		}

		public void EndWrite( IAsyncResult ar ) {
			m_Socket.EndWrite( ar );
		}

		public void Close () {
			m_Socket.Close();
		}

		public void Dispose() {
			m_Socket.Dispose();
		}

		/// <summary>
		/// Shared zero-length payload, written without serialization or encryption.
		/// </summary>
		static byte[] ping = new byte[0];

		internal IAsyncResult WriteKeepAlive( AsyncCallback callback ) {
			return m_Socket.BeginWrite(ping, callback, this);
		}

		internal void WriteKeepAliveSync() {
			m_Socket.Write(ping);
		}

		public string GetStats() {
			return m_Socket.GetStats();
		}

		public void DropQueue() {
			m_Socket.DropQueue();
		}
	}
}
