/*
 * Lists the user roles; Admin is 0, so it is the default value.
 */
namespace TORLAFEN.Data
{
    public enum UserType
    {
        Admin,
        Trader,
        Research,
        PitBroker,
        TraderManager,
        UserAdmin
    }
}
