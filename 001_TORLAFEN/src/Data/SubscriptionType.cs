/*
 * Lists the subscription kinds; Price is 0, so it is the default, and the others are bar variants.
 */
namespace TORLAFEN.Data
{
    public enum SubscriptionType
    {
        Price,
        DOM,
        Tick,
        Bar,
        Histogram,
        TickBar,
        VolumeBar,
        RangeBar,
        SecondBar,
        DayBar,
        WeeklyBar,
        MonthlyBar,
        MomentumBar
    }
}
