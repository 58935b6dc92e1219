// Stand-in for the option, appearance, hit-test and event-argument classes of
// DevExpress.XtraTreeList.TreeList (no registry serves DevExpress).
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList
{
    /// <summary>
    /// Apart from ShowButtons, which is read at EndInit, these options are stored only; the
    /// TreeList here draws no headers, indicator, grid lines or focus frame by them as DevExpress
    /// does.
    /// </summary>
    public class TreeListOptionsView
    {
        public bool ShowColumns { get; set; } = true;

        public bool ShowIndicator { get; set; } = true;

        public bool ShowHorzLines { get; set; } = true;

        public bool ShowVertLines { get; set; } = true;

        public bool AutoWidth { get; set; } = true;

        /// <summary>False: no expand buttons (the tree draws no plus/minus).</summary>
        public bool ShowButtons { get; set; } = true;

        /// <summary>Kept only: how the skin paints glyphs and buttons.</summary>
        public bool AllowGlyphSkinning { get; set; }

        public bool ExpandButtonCentered { get; set; } = true;

        public bool ShowFocusedFrame { get; set; } = true;
    }

    public class TreeListOptionsMenu
    {
        /// <summary>Kept only: the stand-in shows no column header menu.</summary>
        public bool EnableColumnMenu { get; set; } = true;
    }

    public enum ScrollVisibility
    {
        Auto,
        Never,
    }

    /// <summary>When cell editors show their buttons.</summary>
    public enum ShowButtonModeEnum
    {
        Default,
        ShowAlways,
        ShowForFocusedRow,
    }

    /// <summary>
    /// Stored only: the TreeList here edits nothing and never reads these, so a double-click still
    /// toggles a node as in any TreeView.
    /// </summary>
    public class TreeListOptionsBehavior
    {
        public bool Editable { get; set; } = true;

        public bool ReadOnly { get; set; }

        public bool AllowExpandOnDblClick { get; set; } = true;
    }

    public enum TreeListMultiSelectMode
    {
        RowSelect,
    }

    public class TreeListOptionsSelection
    {
        public bool MultiSelect { get; set; }

        public TreeListMultiSelectMode MultiSelectMode { get; set; }

        public bool EnableAppearanceFocusedRow { get; set; } = true;

        public bool EnableAppearanceFocusedCell { get; set; } = true;
    }

    /// <summary>
    /// The TreeList here reads none of these appearances; DevExpress paints rows, focus, selection,
    /// headers and lines by them.
    /// </summary>
    public class TreeListAppearanceCollection
    {
        public AppearanceObject Row { get; } = new AppearanceObject();

        public AppearanceObject FocusedRow { get; } = new AppearanceObject();

        public AppearanceObject SelectedRow { get; } = new AppearanceObject();

        public AppearanceObject HideSelectionRow { get; } = new AppearanceObject();

        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();

        public AppearanceObject Empty { get; } = new AppearanceObject();

        public AppearanceObject HorzLine { get; } = new AppearanceObject();

        public AppearanceObject VertLine { get; } = new AppearanceObject();
    }

    public enum HitInfoType
    {
        None,
        Empty,
        Cell,
        Button,
        StateImage,
    }

    public class TreeListHitInfo
    {
        public TreeListNode Node { get; set; }

        public TreeListColumn Column { get; set; }

        public HitInfoType HitInfoType { get; set; }
    }

    public class GetStateImageEventArgs : EventArgs
    {
        public GetStateImageEventArgs(TreeListNode node)
        {
            Node = node;
        }

        public TreeListNode Node { get; }

        public int NodeImageIndex { get; set; } = -1;
    }

    public delegate void GetStateImageEventHandler(object sender, GetStateImageEventArgs e);

    public class GetCustomNodeCellStyleEventArgs : EventArgs
    {
        public GetCustomNodeCellStyleEventArgs(TreeListNode node, TreeListColumn column, AppearanceObject appearance)
        {
            Node = node;
            Column = column;
            Appearance = appearance;
        }

        public TreeListNode Node { get; }

        public TreeListColumn Column { get; }

        public AppearanceObject Appearance { get; }
    }

    public delegate void GetCustomNodeCellStyleEventHandler(object sender, GetCustomNodeCellStyleEventArgs e);

    public delegate void RowCellClickEventHandler(object sender, RowCellClickEventArgs e);

    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(TreeListMenu menu, TreeListMenuType menuType, TreeListHitInfo hitInfo, Point point)
        {
            Menu = menu;
            MenuType = menuType;
            HitInfo = hitInfo;
            Point = point;
        }

        public TreeListMenu Menu { get; }

        public TreeListMenuType MenuType { get; }

        public TreeListHitInfo HitInfo { get; }

        public Point Point { get; }

        public bool Allow { get; set; } = true;
    }

    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);

    public class CustomColumnDataEventArgs : EventArgs
    {
        public CustomColumnDataEventArgs(TreeListColumn column, object row)
        {
            Column = column;
            Row = row;
        }

        public TreeListColumn Column { get; }

        public object Row { get; }

        public object Value { get; set; }
    }

    public delegate void CustomColumnDataEventHandler(object sender, CustomColumnDataEventArgs e);
}
