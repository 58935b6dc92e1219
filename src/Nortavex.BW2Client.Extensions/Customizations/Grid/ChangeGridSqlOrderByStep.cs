/*
 * Changes a grid's SQL ORDER BY text to a custom value as a single step, leaving the item handling
 * and grid lookup to the grid-step base class.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridSqlOrderByStep : ChangeGridStepBase
    {
        private readonly string originalSqlOrderBy;
        private readonly string customSqlOrderBy;

        public ChangeGridSqlOrderByStep(long businessObjectId, string gridKey, string originalSqlOrderBy, string customSqlOrderBy)
            : base(businessObjectId, gridKey)
        {
            this.originalSqlOrderBy = originalSqlOrderBy;
            this.customSqlOrderBy = customSqlOrderBy;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.SqlOrderBy = customSqlOrderBy;
        }

        /// <summary>
        /// The step runs only while the current clause still equals the recorded original, compared
        /// ordinally.
        /// </summary>
        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlOrderBy, originalSqlOrderBy);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlOrderBy, customSqlOrderBy);
        }

        public override string ToString()
        {
            // Only the target clause appears in the description; the original value is not shown.
            return "For grid [" + gridKey + "] change SQL ORDER BY clause to [" + customSqlOrderBy + "]";
        }
    }
}
