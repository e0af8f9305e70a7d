/*
 * Subscription actions; None is 0, so an unset value requests nothing.
 */
namespace TORLAFEN.Protocol
{
    public enum SubscribeType
    {
        None,
        Subscribe,
        Unsubscribe,
        Reset,
        Load
    }
}
