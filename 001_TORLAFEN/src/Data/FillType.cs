/*
 * The obsolete spread names are aliases sharing SameSide's and Opposite's values.
 */
using System;

namespace TORLAFEN.Data
{
    public enum FillType
    {
        General,
        SameSide,
        Opposite,
        [Obsolete]
        SpreadMain = SameSide,
        [Obsolete]
        SpreadPair = Opposite
    }
}
