/*
 * Filter popup form that swaps the images of four toolbar buttons for ones from ImageHelper.
 */
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.FilterDropDown;
using Nortavex.Controls.Pivot.Helpers;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotFilterPopupContainerForm
        : PivotFilterPopupContainerForm
    {
        public ExtendPivotFilterPopupContainerForm(
            PivotFilterPopupContainerEdit ownerEdit)
            : base(ownerEdit)
        {
            // Runs after the base constructor, so these buttons are the ones the base set up.
            // Other toolbar buttons keep their own images.
            Toolbar[FilterPopupToolbarButtons.IncrementalSearch].Image = ImageHelper.GetMisPivotIncrementalSearchImage();
            Toolbar[FilterPopupToolbarButtons.InvertFilter].Image = ImageHelper.GetMisPivotReverseFiltersImage();
            Toolbar[FilterPopupToolbarButtons.RadioMode].Image = ImageHelper.GetMisPivotRadioModeImage();
            Toolbar[FilterPopupToolbarButtons.ShowOnlyAvailableItems].Image = ImageHelper.GetMisPivotShowAvailableImage();
        }
    }
}
