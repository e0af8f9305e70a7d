/*
 * Protocol body carrying a single chat or news message (tags 1, 2) or lists of them (tags 101,
 * 102) for ProtoSharp serialization.
 */
using System.Collections.Generic;
using ProtoSharp.Core;
using TORLAFEN.Data;

namespace TORLAFEN.Protocol
{
    public class MessageRequest
    {
        [Tag(1)]
        public ChatMessage ChatMessage;
        [Tag(2)]
        public NewsMessage NewsMessage;
        [Tag(101)]
        public List<ChatMessage> ChatMessages;
        [Tag(102)]
        public List<NewsMessage> NewsMessages;
    }
}
