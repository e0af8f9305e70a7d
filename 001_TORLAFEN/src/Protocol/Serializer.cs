/*
 * Thin wrappers around ProtoSharp that turn objects into byte arrays and back, plus one variant
 * that adds a four-byte length prefix.
 */
using System;
using ProtoSharp.Core;

namespace TORLAFEN.Protocol
{
    public static class Serializer
    {
        public static byte[] Serialize<T>(T item)
        {
            return MessageWriter.Write(item);
        }

        static byte[] lenbuf = new byte[4];

        /// <summary>
        /// Writes four placeholder bytes, serializes the item after them, then seeks back and
        /// overwrites them with the payload length in machine byte order. A 10-byte payload gives
        /// 14 bytes whose first four hold 10.
        /// </summary>
        public static byte[] SerializeLen<T>(T item)
        {
            var ms = new System.IO.MemoryStream(128);
            ms.Write(lenbuf, 0, 4);
            ProtoSharp.Core.Serializer.Serialize(new MessageWriter(ms), item);
            ms.Seek(0, System.IO.SeekOrigin.Begin);
            ms.Write(BitConverter.GetBytes((int)(ms.Length - 4)), 0, 4);
            return ms.ToArray();
        }

        public static T Deserialize<T>(byte[] src) where T : class, new()
        {
            return MessageReader.Read<T>(src);
        }

        /// <summary>
        /// Fills the given item instead of constructing a new one.
        /// </summary>
        public static T Deserialize<T>(byte[] src, T item)
        {
            return MessageReader.Read<T>(src, item);
        }
    }
}
