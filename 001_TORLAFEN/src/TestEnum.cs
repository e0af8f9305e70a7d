/*
 * An internal three-member enum with One as 0, the default value.
 */
namespace TORLAFEN
{
    internal enum TestEnum
    {
        One,
        Two,
        Three
    }
}
