/*
 * The two kinds of info request: quote details or index components.
 */
namespace TORLAFEN.Protocol
{
    public enum InfoRequestType
    {
        QuoteDetails,
        IndexComponents
    }
}
