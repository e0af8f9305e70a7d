/*
 * Severity levels in rising order; N_A is 0, so comparisons follow declaration order.
 */
namespace TORLAFEN
{
    public enum Severity
    {
        N_A,
        Dbg,
        Inf,
        Wrn,
        Err,
        Crt,
    }
}
