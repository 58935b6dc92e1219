/*
 * Replaces a grid's SQL HAVING text with a custom value through the grid-step base class, which
 * opens the item, resolves the grid by key and closes the item afterwards.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridSqlHavingStep : ChangeGridStepBase
    {
        private readonly string originalSqlHaving;
        private readonly string customSqlHaving;

        public ChangeGridSqlHavingStep(long businessObjectId, string gridKey, string originalSqlHaving, string customSqlHaving)
            : base(businessObjectId, gridKey)
        {
            this.originalSqlHaving = originalSqlHaving;
            this.customSqlHaving = customSqlHaving;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.SqlHaving = customSqlHaving;
        }

        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlHaving, originalSqlHaving);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            // After Apply, CanApply turns false because the clause no longer equals the original,
            // unless the original and custom values are the same. IsApplied is the test that
            // reports completion.
            return string.Equals(tg.SqlHaving, customSqlHaving);
        }

        public override string ToString()
        {
            return "For grid [" + gridKey + "] change SQL HAVING clause to [" + customSqlHaving + "]";
        }
    }
}
