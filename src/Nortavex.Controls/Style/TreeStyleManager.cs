/*
 * Styles a tree list like the grid: flat look, with skin colours for empty space, rows and grid
 * lines. Unlike the grid, focused, selected and hidden-selection rows are coloured through fixed
 * appearances rather than an event handler.
 */
namespace Nortavex.Controls.Style
{
    using DevExpress.XtraTreeList;

    internal class TreeStyleManager : ViewStyleManager<TreeList>
    {
        #region Public Methods and Operators

        public override void ApplyStyle(TreeList view)
        {
            // The default look and feel is switched off first, otherwise the flat style would be
            // ignored.
            view.LookAndFeel.UseDefaultLookAndFeel = false;
            view.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat;
            // Only the focused-cell highlight is disabled, so the focused row's colour below shows
            // across the whole row.
            view.OptionsSelection.EnableAppearanceFocusedCell = false;
            
            view.Appearance.Empty.BackColor = Skin.ControlSkin.GridBackBrushColor;
            view.Appearance.Row.BackColor = Skin.ControlSkin.GridBackBrushColor;
            view.Appearance.SelectedRow.BackColor = Skin.ControlSkin.GridCurrentNoFocusBrushColor;
            view.Appearance.FocusedRow.BackColor = Skin.ControlSkin.GridCurrentFocusBrushColor;
            // HideSelectionRow is used when the tree loses focus, so it shares the selected-row
            // colour, not the focused colour.
            view.Appearance.HideSelectionRow.BackColor = Skin.ControlSkin.GridCurrentNoFocusBrushColor;


            view.Appearance.FocusedRow.ForeColor = Skin.ControlSkin.GridCellFontBrushColor;
            // BackColor comes from Init, which therefore has to run before this method.
            view.Appearance.HeaderPanel.BackColor = Skin.ControlSkin.GetGridHeaderBackBrushColor(BackColor);

            view.Appearance.VertLine.BackColor = Skin.ControlSkin.GridLineColor;
            view.Appearance.HorzLine.BackColor = Skin.ControlSkin.GridLineColor;
        }

        #endregion
    }
}
