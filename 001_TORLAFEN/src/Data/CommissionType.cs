/*
 * Distinguishes electronic from pit commissions; Electronic is 0, the default value.
 */
namespace TORLAFEN.Data
{
    public enum CommissionType
    {
        Electronic,
        Pit
    }
}
