/*
 * Gives a grid view a flat look, with row, header, group panel and line colours taken from the
 * skin and from the back colour passed to Init. The built-in focus and selection highlighting is
 * switched off. A RowStyle handler then colours focused and selected rows instead.
 */
namespace Nortavex.Controls.Style
{
    using DevExpress.LookAndFeel;
    using DevExpress.XtraGrid.Views.Grid;

    internal class GridStyleManager : ViewStyleManager<GridView>
    {
        #region Public Methods and Operators

        public override void ApplyStyle(GridView view)
        {
            // The grid's own look-and-feel must stop following the application default, or the
            // flat style set on the next line would not apply.
            view.GridControl.LookAndFeel.UseDefaultLookAndFeel = false;
            view.GridControl.LookAndFeel.Style = LookAndFeelStyle.Flat;
            // With these three highlights turned off, the RowStyle handler below decides how
            // focused and selected rows look.
            view.OptionsSelection.EnableAppearanceFocusedCell = false;
            view.OptionsSelection.EnableAppearanceHideSelection = false;
            view.OptionsSelection.EnableAppearanceFocusedRow = false;
            view.OptionsView.ShowIndicator = false;
            view.Appearance.Empty.BackColor = base.Skin.ControlSkin.GridBackBrushColor;
            view.Appearance.Row.BackColor = base.Skin.ControlSkin.GridBackBrushColor;
            view.Appearance.Row.ForeColor = base.Skin.ControlSkin.GridCellFontBrushColor;

            // BackColor is the colour handed to Init, so Init has to run before ApplyStyle.
            view.Appearance.HeaderPanel.BackColor = base.Skin.ControlSkin.GetGridHeaderBackBrushColor(BackColor);
            view.Appearance.GroupPanel.BackColor = base.Skin.ControlSkin.GetGridRowGCBackBrushColor(BackColor);
            view.Appearance.GroupPanel.ForeColor = base.Skin.ControlSkin.GetGridContainerBackBrushColor(BackColor);

            view.Appearance.VertLine.BackColor = base.Skin.ControlSkin.GridLineColor;
            view.Appearance.HorzLine.BackColor = base.Skin.ControlSkin.GridLineColor;

            view.RowStyle += (s, e) =>
                {
                    // Focus is tested first, so a row that is both focused and selected gets the
                    // focus colour; a row that is neither keeps the plain row colour set above.
                    if ((e.State & DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState.FocusedAndGridFocused) == DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState.FocusedAndGridFocused)
                    {
                        e.Appearance.BackColor = base.Skin.ControlSkin.GridCurrentFocusBrushColor;
                        // HighPriority makes this row appearance override the view's other
                        // appearance settings for the row.
                        e.HighPriority = true;
                    }
                    else if ((e.State & DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState.Selected) == DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState.Selected)
                    {
                        e.Appearance.BackColor = base.Skin.ControlSkin.GridCurrentNoFocusBrushColor;
                        e.HighPriority = true;
                    }
                };
        }

        #endregion
    }
}
