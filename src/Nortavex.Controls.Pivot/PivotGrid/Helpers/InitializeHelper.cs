/*
 * Sets up an ExtendPivotGridControl. InitAll adds a Year - Month group, applies a flat dark skin,
 * docks the control to fill its parent and loads the customization tree images, then calls
 * InitOptions. InitOptions sets filter popup, view, customization and menu options and applies the
 * ColorHelper appearance. Each method wraps its changes in its own BeginInit and EndInit, so
 * InitAll runs two batches one after the other rather than nested.
 */
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraPivotGrid;
using Nortavex.Controls.Pivot.Helpers;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    public static class InitializeHelper
    {
        public static void InitAll(ExtendPivotGridControl pivotGridControl, ColorHelper colorHelper)
        {
            pivotGridControl.BeginInit();

            var group1 = new PivotGridGroup
            {
                Caption = "Year - Month",
                Hierarchy = null,
                ShowNewValues = true
            };
            pivotGridControl.Groups.AddRange(new[] {group1});

            pivotGridControl.LookAndFeel.SkinName = "Office 2013 Dark Gray";
            pivotGridControl.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat;
            pivotGridControl.LookAndFeel.UseDefaultLookAndFeel = false;
            pivotGridControl.Location = new Point(0, 0);
            pivotGridControl.Dock = DockStyle.Fill;
            pivotGridControl.TabIndex = 0;

            var imageCollection = new ImageCollection();
            foreach (Image image in ImageHelper.GetImageList().Images)
            {
                imageCollection.AddImage(image);
            }

            // CustomizationTreeNodeImages is set through the PivotGridControl type, so it is
            // static and shared by every PivotGridControl. Each call replaces it with a new
            // collection built from ImageHelper's list.
            PivotGridControl.CustomizationTreeNodeImages = imageCollection;

            pivotGridControl.EndInit();

            // Runs after EndInit, so options and colors are applied in a separate batch once the
            // skin and group are in place.
            InitOptions(pivotGridControl, colorHelper);
        }

        public static void InitOptions(ExtendPivotGridControl pivotGridControl, ColorHelper colorHelper)
        {
            pivotGridControl.BeginInit();

            pivotGridControl.OptionsFilterPopup.ToolbarButtons = (FilterPopupToolbarButtons) 53;
            pivotGridControl.OptionsFilterPopup.FieldFilterPopupMode = FieldFilterPopupMode.Excel;
            pivotGridControl.CustomizationFormBounds = new Rectangle(0, 0, 500, 500);
            pivotGridControl.OptionsMenu.EnableFormatRulesMenu = true;

            pivotGridControl.OptionsView.ShowFilterHeaders = false;
            pivotGridControl.OptionsView.ShowFilterSeparatorBar = false;
            pivotGridControl.OptionsView.ColumnTotalsLocation = PivotTotalsLocation.Near;
            // Totals are shown even for single values, at the custom, grand and ordinary levels
            // alike.
            pivotGridControl.OptionsView.ShowCustomTotalsForSingleValues = true;
            pivotGridControl.OptionsView.ShowGrandTotalsForSingleValues = true;
            pivotGridControl.OptionsView.ShowTotalsForSingleValues = true;

            // Fields can always be hidden, and the prefilter is turned off.
            pivotGridControl.OptionsCustomization.AllowHideFields = AllowHideFieldsType.Always;
            pivotGridControl.OptionsCustomization.AllowPrefilter = false;

            // Appearance colors are applied last, inside the same batch as the options.
            colorHelper.InitializePivotGridAppearance(pivotGridControl.Appearance);

            pivotGridControl.EndInit();
        }
    }
}
