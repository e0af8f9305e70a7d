/*
 * A name and value string pair, tagged 1 and 2 for ProtoSharp.
 */
using System;
using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class QuoteDetailsProperty
    {
        [Tag(1)]
        public String Name;
        [Tag(2)]
        public String Value;
    }
}
