/*
 * Lists the contract types; Electronic is 0, so it is the default value.
 */
namespace TORLAFEN.Data
{
    public enum ContractType
    {
        Electronic,
        Pit,
        Routed,
        SideBySide
    }
}
