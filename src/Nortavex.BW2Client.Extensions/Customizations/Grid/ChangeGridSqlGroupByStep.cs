/*
 * Sets a grid's SQL GROUP BY text to a custom value as one step run by the grid-step base class,
 * which opens the item and finds the grid by its key.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridSqlGroupByStep : ChangeGridStepBase
    {
        private readonly string originalSqlGroupBy;
        private readonly string customSqlGroupBy;

        public ChangeGridSqlGroupByStep(long businessObjectId, string gridKey, string originalSqlGroupBy, string customSqlGroupBy)
            : base(businessObjectId, gridKey)
        {
            this.originalSqlGroupBy = originalSqlGroupBy;
            this.customSqlGroupBy = customSqlGroupBy;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.SqlGroupBy = customSqlGroupBy;
        }

        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            // Keeps the step from overwriting a clause that no longer holds the expected original.
            // The comparison is ordinal, so even a difference in case blocks the step.
            return string.Equals(tg.SqlGroupBy, originalSqlGroupBy);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlGroupBy, customSqlGroupBy);
        }

        public override string ToString()
        {
            return "For grid [" + gridKey + "] change SQL GROUP BY clause to [" + customSqlGroupBy + "]";
        }
    }
}
