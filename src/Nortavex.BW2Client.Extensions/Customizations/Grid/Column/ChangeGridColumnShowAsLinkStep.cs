/*
 * Sets whether one grid column renders as a link, relying on the column-step base class to open
 * the item, find the grid and column, and confirm that the column's field name matches.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column
{
    public class ChangeGridColumnShowAsLinkStep : ChangeGridColumnStepBase
    {
        private readonly bool showAsLink;

        public ChangeGridColumnShowAsLinkStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName, bool showAsLink)
            : base(businessObjectId, gridKey, gridColumnGuid, columnName)
        {
            this.showAsLink = showAsLink;
        }

        protected override void Apply(IUpdatableGridColumnInfo column)
        {
            column.Link = showAsLink;
        }

        protected override bool IsApplied(IUpdatableGridColumnInfo column)
        {
            // The flag is compared directly, so a column already in the target state reports
            // applied before Apply ever runs.
            return column.Link == showAsLink;
        }

        public override string ToString()
        {
            return "Change column [" + columnName + "](" + gridColumnGuid + ") in grid [" + gridKey + "] to "
                   + (showAsLink ? "show as link" : "do not show as link");
        }
    }
}
