/*
 * Rewrites a grid's SQL SELECT query as one step, gated on the grid still holding the expected
 * original query and finished once it holds the custom one.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridSqlSelectStep : ChangeGridStepBase
    {
        private readonly string originalSqlSelect;
        private readonly string customSqlSelect;

        public ChangeGridSqlSelectStep(long businessObjectId, string gridKey, string originalSqlSelect, string customSqlSelect)
            : base(businessObjectId, gridKey)
        {
            this.originalSqlSelect = originalSqlSelect;
            this.customSqlSelect = customSqlSelect;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.SqlSelect = customSqlSelect;
        }

        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            // A null original matches only a null current value, because string.Equals treats an
            // empty string and null as different.
            return string.Equals(tg.SqlSelect, originalSqlSelect);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlSelect, customSqlSelect);
        }

        public override string ToString()
        {
            return "For grid [" + gridKey + "] change SQL SELECT query to [" + customSqlSelect + "]";
        }
    }
}
