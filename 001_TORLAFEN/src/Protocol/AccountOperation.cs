/*
 * Lists account actions, from create or update through locking, margins and zeroing out; None is
 * 0, so it is the default.
 */
namespace TORLAFEN.Protocol
{
    public enum AccountOperation
    {
        None,
        CreateOrUpdate,
        Change,
        Delete,
        Recreate,
        ResetBalance,
        AdjustBalance,
        Lock,
        Unlock,
        LockTrading,
        UnlockTrading,
        SetMargins,
        ZeroOutBalance,
        ZeroOutPositions
    }
}
