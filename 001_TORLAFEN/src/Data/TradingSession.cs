namespace TORLAFEN.Data
{
    /// <summary>
    /// TradingSession enum values represent possible types of TradingSessions.
    /// Mixing these values through bitwise ORing represents new trading sessions.
    /// </summary>
    public enum TradingSession
    {
        Unspecified = 0,
        Main = 1,
        PreMarket = 1 << 1,
        AfterHours = 1 << 2,
    }
}
