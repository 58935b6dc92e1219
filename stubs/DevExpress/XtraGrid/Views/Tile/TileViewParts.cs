// Stand-in for the parts of DevExpress.XtraGrid.Views.Tile.TileView (no registry serves
// DevExpress): its options, the columns that play a part in a tile, the tile template, the Kanban
// groups and the event arguments of its events.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Tile
{
    /// <summary>
    /// Holds TileView settings and event data as plain values: option properties only store what
    /// they are given, the appearance and option objects are created once per owner and exposed
    /// read-only, and an element's Image reads and writes ImageOptions.Image, so both names reach
    /// the same picture.
    /// </summary>
    public enum TileViewLayoutMode
    {
        Default,
        Kanban,
    }

    public class TileViewOptionsTiles
    {
        public TileViewLayoutMode LayoutMode { get; set; }

        public Size ItemSize { get; set; } = new Size(248, 124);

        public int RowCount { get; set; }

        public int ColumnCount { get; set; }

        public Padding Padding { get; set; }

        public Padding ItemPadding { get; set; }

        public int IndentBetweenGroups { get; set; }

        public Padding GroupTextPadding { get; set; }

        public DevExpress.XtraEditors.TileItemBorderVisibility ItemBorderVisibility { get; set; }

        public bool StretchItems { get; set; }
    }

    public class TileViewOptionsKanban
    {
        public KanbanGroupFooterButton GroupFooterButton { get; } = new KanbanGroupFooterButton();

        public ContextItemCollection GroupHeaderContextButtons { get; } = new ContextItemCollection();

        public ContextItemCollectionOptions GroupHeaderContextButtonOptions { get; } = new ContextItemCollectionOptions();

        public List<KanbanGroup> Groups { get; } = new List<KanbanGroup>();

        public DefaultBoolean ShowGroupBackground { get; set; }
    }

    public class TileViewOptionsDragDrop
    {
        public bool AllowDrag { get; set; }
    }

    public enum BackgroundColorMode
    {
        Default,
        UseItemBackColor,
    }

    public class TileViewOptionsView
    {
        public BackgroundColorMode BackgroundColorMode { get; set; }
    }

    public class TileViewColumns
    {
        public GridColumn GroupColumn { get; set; }
    }

    public class TileViewAppearances
    {
        public AppearanceObject ItemFocused { get; } = new AppearanceObject();

        public AppearanceObject Group { get; } = new AppearanceObject();

        public AppearanceObject EmptySpace { get; } = new AppearanceObject();
    }

    /// <summary>A group (column) of a Kanban board: the group column's value that puts a tile into it, and its footer button.</summary>
    public class KanbanGroup
    {
        public string Name { get; set; }

        public string Caption { get; set; }

        public object GroupValue { get; set; }

        public KanbanGroupFooterButton FooterButton { get; } = new KanbanGroupFooterButton();
    }

    public class KanbanGroupFooterButton
    {
        public DefaultBoolean Visible { get; set; } = DefaultBoolean.Default;

        public string Text { get; set; }
    }

    /// <summary>One element of a tile: the column it shows, or a text or image.</summary>
    public class TileViewItemElement
    {
        public GridColumn Column { get; set; }

        public string Name { get; set; }

        public string Text { get; set; }

        public Image Image
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        public int RowIndex { get; set; }

        public int ColumnIndex { get; set; }

        public int Width { get; set; }

        public int Height { get; set; }

        public bool StretchHorizontal { get; set; }

        public bool ImageVisible { get; set; } = true;

        public DevExpress.XtraEditors.TileItemContentAlignment TextAlignment { get; set; }

        public AnchorAlignment AnchorAlignment { get; set; }

        public TileItemElementAppearances Appearance { get; } = new TileItemElementAppearances();

        public TileItemElementImageOptions ImageOptions { get; } = new TileItemElementImageOptions();
    }

    public class TileItemElementAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();
    }

    public class TileItemElementImageOptions
    {
        public Image Image { get; set; }

        public DevExpress.XtraEditors.TileItemContentAlignment ImageAlignment { get; set; }

        public DevExpress.XtraEditors.TileItemImageScaleMode ImageScaleMode { get; set; }

        public Size ImageSize { get; set; }
    }

    public class TileViewItemElementCollection : Collection<TileViewItemElement>
    {
    }

    public class TileViewItemClickEventArgs : EventArgs
    {
        public TileViewItemClickEventArgs(int rowHandle)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }
    }

    public delegate void TileViewItemClickEventHandler(object sender, TileViewItemClickEventArgs e);

    public class TileViewItem
    {
        public TileViewItemElementCollection Elements { get; } = new TileViewItemElementCollection();
    }

    public class TileViewItemCustomizeEventArgs : EventArgs
    {
        public TileViewItemCustomizeEventArgs(int rowHandle, TileViewItem item)
        {
            RowHandle = rowHandle;
            Item = item;
        }

        public int RowHandle { get; }

        public TileViewItem Item { get; }
    }

    public delegate void TileViewItemCustomizeEventHandler(object sender, TileViewItemCustomizeEventArgs e);

    public class GroupFooterButtonClickEventArgs : EventArgs
    {
        public GroupFooterButtonClickEventArgs(object groupValue)
        {
            GroupValue = groupValue;
        }

        public object GroupValue { get; }
    }

    public delegate void GroupFooterButtonClickEventHandler(object sender, GroupFooterButtonClickEventArgs e);

    public class GroupHeaderContextButtonClickEventArgs : EventArgs
    {
        public GroupHeaderContextButtonClickEventArgs(ContextItem item, object groupValue)
        {
            Item = item;
            GroupValue = groupValue;
        }

        public ContextItem Item { get; }

        public object GroupValue { get; }
    }

    public delegate void GroupHeaderContextButtonClickEventHandler(object sender, GroupHeaderContextButtonClickEventArgs e);

    public class BeforeItemDragEventArgs : EventArgs
    {
        public BeforeItemDragEventArgs(int rowHandle)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }

        public bool Cancel { get; set; }
    }

    public delegate void TileViewBeforeItemDragEventHandler(object sender, BeforeItemDragEventArgs e);

    public class ItemDropEventArgs : EventArgs
    {
        public ItemDropEventArgs(int rowHandle, object groupColumnValue)
        {
            RowHandle = rowHandle;
            GroupColumnValue = groupColumnValue;
        }

        public int RowHandle { get; }

        public object GroupColumnValue { get; }
    }

    public delegate void TileViewItemDropEventHandler(object sender, ItemDropEventArgs e);
}
