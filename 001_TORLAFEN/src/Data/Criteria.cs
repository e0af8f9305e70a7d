/*
 * Describes a symbol search as ProtoSharp-tagged fields: search text, match mode, contract kinds
 * and a record limit. It can also filter by exchange, group, contract type, option side, parent,
 * base contract and compound type. AdditionalExpression joins another SymbolLookupCriteria with
 * And or Or. Because that operand can carry its own expression, searches can form a chain of any
 * length.
 */
using System.Collections.Generic;

namespace TORLAFEN.Data
{
    public class SymbolLookupCriteria : IDEntity
    {
        [ProtoSharp.Core.Tag(10)]
        public string SearchText;
        [ProtoSharp.Core.Tag(11)]
        public List<ContractKind> ContractKinds;
        [ProtoSharp.Core.Tag(12)]
        public int MaxRecords;
        [ProtoSharp.Core.Tag(13)]
        public SymbolLookupMode Mode;
        [ProtoSharp.Core.Tag(14)]
        public int ExchangeID;
        [ProtoSharp.Core.Tag(15)]
        public int ContractGroupID;
        [ProtoSharp.Core.Tag(16)]
        public ContractType ContractType;
        [ProtoSharp.Core.Tag(17)]
        public bool ByBaseContractsOnly;
        [ProtoSharp.Core.Tag(18)]
        public bool OptionsRequired;
        [ProtoSharp.Core.Tag(19)]
        public SymbolLookupCriteriaOptionType OptionType;
        [ProtoSharp.Core.Tag(20)]
        public int ParentContractID;
        [ProtoSharp.Core.Tag(21)]
        public int BaseContractID;
        [ProtoSharp.Core.Tag(22)]
        public CompoundType CompoundType;
        [ProtoSharp.Core.Tag(23)]
        public SymbolLookupExpression AdditionalExpression;
    }

    public class SymbolLookupExpression
    {
        [ProtoSharp.Core.Tag(1)]
        public SymbolLookupOperator Operator;
        [ProtoSharp.Core.Tag(2)]
        public SymbolLookupCriteria Operand;
    }

    /// <summary>
    /// Each enum's first member is 0, so an unset OptionType is All, Mode is AnyInclusion and
    /// Operator is And.
    /// </summary>
    public enum SymbolLookupCriteriaOptionType { All, Put, Call }
    public enum SymbolLookupMode { AnyInclusion, SymbolStartsWith, DescriptionStartsWith, AnyStartsWith, ExactMatch }
    public enum SymbolLookupOperator { And, Or }
}
