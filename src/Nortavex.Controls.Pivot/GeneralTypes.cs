/*
 * Enums for pivot field setup: formatter, sort order, aggregation formula and translation length.
 */
using DevExpress.XtraPivotGrid;

namespace Nortavex.Controls.Pivot
{
    public enum SpecialFormatter
    {
        None,
        Month,
        Quarter,
        Weekday,
        Week,

    }

    public enum Order
    {
        ASC,
        DESC,
    }

    /// <summary>
    /// LoadDataHelper writes any member other than the last two straight into SQL as the function
    /// name.
    /// </summary>
    public enum Formula
    {
        SUM,
        MAX,
        MIN,
        COUNT,
        COUNT_DISTINCT,
        AGGREGATION_IN_QUERY
    }

    public enum TranslationFormat
    {
        None,
        Short,
        Medium,
        Long
    }
}
