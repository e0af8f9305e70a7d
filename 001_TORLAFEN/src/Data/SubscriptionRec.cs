/*
 * Links a user ID and contract ID with a date; ProtoSharp tags start at 2.
 */
using System;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class SubscriptionRec
    {
        [Tag(2)]
        public Int32 UserID;
        [Tag(3)]
        public Int32 ContractID;
        [Tag(4)]
        public DateTime Date;
    }
}
