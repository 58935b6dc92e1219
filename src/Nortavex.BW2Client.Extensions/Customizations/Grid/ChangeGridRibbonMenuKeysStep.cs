/*
 * Swaps a grid's ribbon menu keys for a custom value as one customization step, with the item
 * opening, grid lookup and closing left to the grid-step base class. The step applies only while
 * the grid still holds the expected original keys, and it counts as done once the grid holds the
 * custom keys.
 */
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public class ChangeGridRibbonMenuKeysStep : ChangeGridStepBase
    {
        private readonly string originalRibbonMenuKeys;
        private readonly string customRibbonMenuKeys;

        public ChangeGridRibbonMenuKeysStep(long businessObjectId, string gridKey, string originalRibbonMenuKeys, string customRibbonMenuKeys)
            : base(businessObjectId, gridKey)
        {
            this.originalRibbonMenuKeys = originalRibbonMenuKeys;
            this.customRibbonMenuKeys = customRibbonMenuKeys;
        }

        protected override void Apply(IUpdatableGridInfo tg)
        {
            tg.RibbonMenuKeys = customRibbonMenuKeys;
        }

        protected override bool CanApply(IUpdatableGridInfo tg)
        {
            // Ordinal, case-sensitive match, and two nulls count as equal.
            return string.Equals(tg.RibbonMenuKeys, originalRibbonMenuKeys);
        }

        protected override bool IsApplied(IUpdatableGridInfo tg)
        {
            return string.Equals(tg.RibbonMenuKeys, customRibbonMenuKeys);
        }

        public override string ToString()
        {
            return "For grid [" + gridKey + "] change ribbon menu key to [" + customRibbonMenuKeys + "]";
        }
    }
}
