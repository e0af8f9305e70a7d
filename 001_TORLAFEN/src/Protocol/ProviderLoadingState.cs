/*
 * Loading phases before and after a load; None is 0, the default value.
 */
namespace TORLAFEN.Protocol
{
    public enum ProviderLoadingState
    {
        None,
        PreLoad,
        PostLoad,
    }
}
