// Stand-in for the option classes of DevExpress.XtraGrid.Views.Grid.GridView (no registry serves
// DevExpress): what the table view shows and lets the user do.
namespace DevExpress.XtraGrid.Views.Grid
{
    /// <summary>
    /// Plain settable options with their starting values; nothing in these classes acts when a
    /// value changes.
    /// </summary>
    public class GridOptionsView
    {
        public bool ShowGroupPanel { get; set; } = true;

        public bool ShowGroupedColumns { get; set; }

        public bool ShowIndicator { get; set; } = true;

        public bool ShowAutoFilterRow { get; set; }

        public bool ShowColumnHeaders { get; set; } = true;

        public DevExpress.Utils.DefaultBoolean ShowHorizontalLines { get; set; } = DevExpress.Utils.DefaultBoolean.Default;

        public DevExpress.Utils.DefaultBoolean ShowVerticalLines { get; set; } = DevExpress.Utils.DefaultBoolean.Default;

        public bool ColumnAutoWidth { get; set; } = true;

        public bool ShowBands { get; set; } = true;

        public GroupFooterShowMode GroupFooterShowMode { get; set; } = GroupFooterShowMode.VisibleIfExpanded;
    }

    public class GridOptionsCustomization
    {
        public bool AllowGroup { get; set; } = true;

        public bool AllowColumnMoving { get; set; } = true;

        public bool AllowQuickHideColumns { get; set; } = true;

        public DevExpress.Utils.DefaultBoolean AllowMergedGrouping { get; set; } = DevExpress.Utils.DefaultBoolean.Default;
    }

    public class GridOptionsMenu
    {
        public bool EnableColumnMenu { get; set; } = true;

        public bool ShowAutoFilterRowItem { get; set; } = true;
    }
}
