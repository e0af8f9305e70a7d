/*
 * Base records fix tag 1 for ID and tag 2 for Name, and derived wire types number their own fields
 * after those. OrderChild puts OrderID at tag 2 and returns it as ParentKey, tying states,
 * commands and fills to their order.
 */
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class IDEntity
    {
        [Tag(1)]
        public int ID;
    }

    public class NamedEntity : IDEntity
    {
        [Tag(2)]
        public string Name;
    }

    public abstract class ChildEntity<T> : IDEntity
    {
        public abstract T ParentKey { get; }
    }

    public abstract class ChildEntityEx<T> : ChildEntity<T> { }

    /// <summary>
    /// Base of the records that belong to one order: states, commands, fills
    /// </summary>
    public abstract class OrderChild : IDChildEntity
    {
        [Tag(2)]
        public int OrderID;

        public override int ParentKey { get { return OrderID; } }
    }

    /// <summary>
    /// None is the only value OnLogon treats as success.
    /// </summary>
    public enum FailReason { None, UnknownUser, WrongPassword }

    public enum ChannelAccess { Read, Write }

    public enum LimitType { MaxOrderQuantity, MaxPosition }

    public class ChatMessage { }

    public class NewsMessage { }
}
