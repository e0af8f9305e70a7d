/*
 * Change kinds for records; None is 0, so an unset value means no change.
 */
namespace TORLAFEN.Protocol
{
    public enum ChangeType
    {
        None,
        Add,
        Update,
        Delete,
        Reset
    }
}
