using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column {
    /// <summary>
    /// Sets the caption key of one grid column, found by its column guid through the base step.
    /// </summary>
    public class ChangeGridColumnCaptionKeyStep:ChangeGridColumnStepBase {
        private readonly string captionKey;

        public ChangeGridColumnCaptionKeyStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName, string captionKey) : base(businessObjectId, gridKey, gridColumnGuid, columnName) {
            this.captionKey = captionKey;
        }

        protected override void Apply(IUpdatableGridColumnInfo column) {
            column.CaptionKey = captionKey;
        }

        /// <summary>
        /// Applied when the current caption key equals the target, ignoring case; null and empty
        /// count as the same, so an empty key is applied only when the target is empty too.
        /// </summary>
        protected override bool IsApplied(IUpdatableGridColumnInfo column) {
            return column.CaptionKey.EmptyOrEqual(captionKey,  StringComparison.InvariantCultureIgnoreCase);
        }

        public override string ToString() {
            return $"Change column [{columnName}]({gridColumnGuid}) in grid [{gridKey}] caption key to [{captionKey}]";
        }
    }
}
