/*
 * Order link kinds; Normal is 0, so it is the default value.
 */
namespace TORLAFEN.Protocol
{
    public enum ExtOrderType
    {
        Normal,
        OCO,
        OSO,
    }
}
