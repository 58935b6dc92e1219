/*
 * Sets a grid's SQL WHERE text to a custom value through the grid-step base class, guarded by a
 * match on the expected original clause.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridSqlWhereStep : ChangeGridStepBase
    {
        private readonly string originalSqlWhere;
        private readonly string customSqlWhere;

        /// <summary>
        /// Both clauses are stored exactly as given, and nothing here checks the SQL text.
        /// </summary>
        public ChangeGridSqlWhereStep(long businessObjectId, string gridKey, string originalSqlWhere, string customSqlWhere)
            : base(businessObjectId, gridKey)
        {
            this.originalSqlWhere = originalSqlWhere;
            this.customSqlWhere = customSqlWhere;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.SqlWhere = customSqlWhere;
        }

        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlWhere, originalSqlWhere);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.SqlWhere, customSqlWhere);
        }

        public override string ToString()
        {
            return "For grid [" + gridKey + "] change SQL WHERE clause to [" + customSqlWhere + "]";
        }
    }
}
