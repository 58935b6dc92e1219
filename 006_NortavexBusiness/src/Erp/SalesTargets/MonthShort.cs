namespace Nortavex.Business
{
    /// <summary>
    /// Short month names; the sales target amount fields are named by them
    /// (SalesTargetItemPersonnel_AmountJanCC...), and a value is the month of the year.
    /// </summary>
    public enum MonthShort
    {
        Jan = 1,
        Feb,
        Mar,
        Apr,
        May,
        Jun,
        Jul,
        Aug,
        Sep,
        Oct,
        Nov,
        Dec
    }
}
