using ProtoSharp.Core;

namespace TORLAFEN.Data
{
    public class Account : NamedEntity { }

    public class Balance
    {
        [Tag(1)]
        public int AccountID;
        [Tag(2)]
        public int CurrencyID;
        [Tag(3)]
        public double NetLiquidatingValue;
        [Tag(4)]
        public double SettlePnL;
    }

    /// <summary>
    /// Net position of one account in one contract: signed volume at its average price
    /// </summary>
    public class Position
    {
        [Tag(1)]
        public int AccountID;
        [Tag(2)]
        public int ContractID;
        [Tag(3)]
        public int Volume;
        [Tag(4)]
        public double Price;
    }

    public class CurrencyRate { }

    public class CompoundPositionGroup { }

    public class Margin { }

    public class ExternalAccountCredentials { }

    public class AccountClearer { }
}
