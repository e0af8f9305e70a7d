using System;

namespace TORLAFEN.Data
{
    /// <summary>
    /// Enum values are used to represent order types in DB.
    /// Do not reorder the values; keep it in sync with DB definitions.
    /// </summary>
    public enum OrderType
    {
        Market,
        Limit,
        Stop,
        StopLimit,
        MarketIfTouched,
        MarketToLimit,
        MarketOnOpen,
        MarketOnClose,
        MarketOnPitOpen,
        MarketOnPitClose,
        TrailingStopLoss,
        TrailingStopLimit,
        Iceberg
    }

    /// <summary>
    /// Enum values are used to represent order states in DB.
    /// Do not reorder the values; keep it in sync with DB definitions.
    /// </summary>
    public enum OrderState
    {
        None,
        Sent,
        Accepted,
        Held,
        Working,
        Completed,
        Cancelled,
        Rejected,
        Unknown,
    }
}
