/*
 * Defines the states a command can reach and the kinds of command: create, modify or cancel.
 */
namespace TORLAFEN.Data
{
    public enum CommandState
    {
        Sent,
        Executed,
        Failed
    }

    public enum CommandType
    {
        Create,
        Modify,
        Cancel
    }
}
