/*
 * Defines Session and SessionEnd records whose fields carry ProtoSharp tag numbers, with the ID
 * coming from the IDEntity base.
 */
using System;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class Session : IDEntity
    {
        [Tag(2)]
        public string UserName;
        [Tag(3)]
        public string Address;
        [Tag(4)]
        public string AppTitle;
        [Tag(5)]
        public string Version;
        [Tag(6)]
        public string PublicKeyToken;
        [Tag(7)]
        public DateTime StartTime;

        public SessionEnd GetSessionEnd()
        {
            // The end record reuses this session's ID and stamps the current time in UTC.
            return new SessionEnd() { ID = this.ID, EndTime = DateTime.UtcNow };
        }
    }

    public class SessionEnd : IDEntity
    {
        [Tag(2)]
        public DateTime EndTime;
    }
}
