/*
 * Builds a display name for a compound contract from a base symbol and its leg declarations.
 * Compound holds the compound type, leg list and base contract ID, which carry ProtoSharp tags 10
 * to 12; ID has no tag. ComposeContractName makes two passes over the legs. The first checks
 * whether all legs share one month-year, whether every quantity is plus or minus 1, and whether
 * every quantity is positive. The second writes each leg's sign, size and month only where those
 * checks fail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TORLAFEN.Data
{
    public class Compound
    {
        /// <summary>
        /// Per-leg input to ComposeContractName; only Quantity, MonthYear, Suffix and IsEquity
        /// shape the returned text.
        /// </summary>
        public struct CommonLegDeclaration
        {
            public int Quantity;
            public DateTime ExpirationDate;
            public bool IsOption;
            public bool IsFuture;
            public bool IsEquity;
            public string MonthYear;
            public string Suffix;
        }

        public int ID;

        [ProtoSharp.Core.Tag(10)]
        public CompoundType CompoundType;
        [ProtoSharp.Core.Tag(11)]
        public List<CompoundLeg> Legs;

        [ProtoSharp.Core.Tag(12)]
        public int BaseContractID;

        /// <summary>
        /// The Legs parameter hides the Legs field, so only the passed declarations are read, and a
        /// null baseSymbol or Legs throws. Example: base "ES FUT" with legs (+1, "H5", suffix "A")
        /// and (-2, "M5", "B") gives "ES", the type abbreviation, then "+1 H5A,-2 M5B".
        /// </summary>
        public string ComposeContractName(string baseSymbol, DateTime expirationDate, List<CommonLegDeclaration> Legs)
        {
            bool same_month_year = true;
            bool same_ammount = true;
            bool same_postives = true;
            int opts_cnt = 0;
            string buf = string.Empty;
            string monthYear = string.Empty;
            DateTime min_expiration = expirationDate;
            bool any_equity = false;
            foreach (CommonLegDeclaration leg in Legs)
            {
                if (leg.ExpirationDate < min_expiration || min_expiration == DateTime.MinValue)
                    min_expiration = leg.ExpirationDate;

                int fac = leg.Quantity;
                // Legs with no MonthYear are skipped here, so if none has one, monthYear stays
                // empty and same_month_year stays true.
                if (!string.IsNullOrEmpty(leg.MonthYear))
                {
                    if (monthYear == string.Empty)
                        monthYear = leg.MonthYear;

                    same_month_year = same_month_year && leg.MonthYear == monthYear;
                }
                if (leg.IsEquity)
                    any_equity = true;

                opts_cnt += leg.IsOption ? 1 : 0;
                // A zero quantity fails both tests, so it is written as "-0".
                same_ammount = same_ammount && Math.Abs(fac) == 1;
                same_postives = same_postives && fac > 0;
            }
            StringBuilder sb = new StringBuilder();
            {
                string bs = baseSymbol;
                // Keeps only the text before the first space; a space at index 0 stays, because
                // the test needs an index above zero.
                if (bs.IndexOf(' ') > 0)
                    bs = bs.Remove(bs.IndexOf(' '));

                sb.AppendFormat("{0}", bs);
                // A shared month is written once after the symbol and left out of every leg; any
                // equity leg puts a space before it.
                if (same_month_year)
                {
                    if (any_equity)
                        sb.Append(" ");

                    sb.Append(monthYear);
                }
                // The compound type's name, passed through Tools.MakeAbbrev, sits between single
                // spaces.
                sb.AppendFormat(" {0} ", Tools.MakeAbbrev(CompoundType.ToString()));
                {
                    int k = 0;
                    foreach (CommonLegDeclaration leg in Legs)
                    {
                        int fac = leg.Quantity;

                        // Signs appear only when some quantity is not positive, and sizes only
                        // when some magnitude is not 1, so an all +1 spread shows just months and
                        // suffixes.
                        if (!same_postives)
                            sb.Append(fac > 0 ? "+" : "-");

                        if (!same_ammount)
                            sb.Append(Math.Abs(fac).ToString());

                        // A leg without MonthYear gets neither month nor Suffix, only its sign and
                        // size.
                        if (!string.IsNullOrEmpty(leg.MonthYear))
                        {
                            if (!same_ammount)
                                sb.Append(" ");

                            if (!same_month_year)
                            {
                                sb.Append(leg.MonthYear);
                                if (leg.IsEquity)
                                    sb.Append(" ");
                            }
                            sb.Append(leg.Suffix);
                        }
                        // Commas go between legs, never after the last. Empty Legs yields only the
                        // symbol, month part and abbreviation with a trailing space.
                        if (++k < Legs.Count)
                            sb.Append(",");
                    }
                    return sb.ToString();
                }
            }
        }
    }
}
