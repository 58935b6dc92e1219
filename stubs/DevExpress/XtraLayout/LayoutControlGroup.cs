// Stand-in for DevExpress.XtraLayout.LayoutControlGroup (no registry serves DevExpress): a group
// of layout items shown by a WinForms Panel that draws the group's frame and caption. In Regular
// mode the items are stacked top to bottom and multi-line editors share the height left over; in
// Table mode a WinForms TableLayoutPanel puts each item into its cell.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Padding = System.Windows.Forms.Padding;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    /// <summary>
    /// Regular mode stacks each visible item at the full content width in list order, 2 pixels
    /// apart. DevExpress instead places items by their Location and Size and can put them side by
    /// side. Stretching items split the height left after the fixed ones evenly but never get less
    /// than their own preferred height. Table mode hands the item hosts to the inner
    /// TableLayoutPanel, which is shown only in that mode.
    /// </summary>
    public class LayoutControlGroup : BaseLayoutItem, System.ComponentModel.ISupportInitialize
    {
        private const int Spacing = 2;
        private const int FramePadding = 6;

        private readonly List<BaseLayoutItem> items = new List<BaseLayoutItem>();
        private readonly GroupPanel panel;
        private readonly TableLayoutPanel table;
        private LayoutMode layoutMode = LayoutMode.Regular;
        private bool groupBordersVisible = true;
        private OptionsTableLayoutGroup optionsTableLayoutGroup;
        private bool arranging;

        public LayoutControlGroup()
        {
            panel = new GroupPanel(this);
            table = new TableLayoutPanel { Visible = false, Margin = System.Windows.Forms.Padding.Empty, Padding = System.Windows.Forms.Padding.Empty };
            panel.Controls.Add(table);
        }

        public LayoutMode LayoutMode
        {
            get => layoutMode;
            set
            {
                layoutMode = value;
                Relayout();
            }
        }

        public bool GroupBordersVisible
        {
            get => groupBordersVisible;
            set
            {
                groupBordersVisible = value;
                OnAppearanceChanged();
            }
        }

        /// <summary>The group's items; AddRange adds them in the order of their designer Location (top to bottom, left to right).</summary>
        public LayoutGroupItemCollection Items => new LayoutGroupItemCollection(this, items);

        public DevExpress.Utils.AppearanceObject AppearanceGroup { get; } = new DevExpress.Utils.AppearanceObject();

        /// <summary>A collapsed group hides its items; a change is reported by the layout control's GroupExpandChanged.</summary>
        public bool Expanded
        {
            get => expanded;
            set
            {
                if (expanded == value)
                {
                    return;
                }

                // A collapsed group here only hides its items. PreferredHeight still counts them,
                // so the group keeps its full height, whereas DevExpress shrinks a collapsed group
                // to its caption.
                expanded = value;
                foreach (var item in items)
                {
                    item.Host.Visible = value && item.IsVisible;
                }

                Relayout();
                for (var control = panel.Parent; control != null; control = control.Parent)
                {
                    if (control is LayoutControl layoutControl)
                    {
                        layoutControl.RaiseGroupExpandChanged(this);
                        break;
                    }
                }
            }
        }

        private bool expanded = true;

        /// <summary>
        /// ExpandButtonVisible and ExpandOnDoubleClick are only stored. No expand button is drawn
        /// and a double click does not toggle Expanded here, unlike DevExpress.
        /// </summary>
        public bool ExpandButtonVisible { get; set; }

        public bool ExpandOnDoubleClick { get; set; }

        public DevExpress.Utils.DefaultBoolean EnableIndentsWithoutBorders { get; set; }

        public DevExpress.Utils.GroupElementLocation HeaderButtonsLocation { get; set; }

        public bool AllowBorderColorBlending { get; set; }

        public bool AllowDrawBackground { get; set; } = true;

        public DevExpress.Utils.GroupStyle GroupStyle { get; set; }

        public OptionsItemText OptionsItemText { get; } = new OptionsItemText();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Relayout();
        }

        public OptionsTableLayoutGroup OptionsTableLayoutGroup => optionsTableLayoutGroup ?? (optionsTableLayoutGroup = new OptionsTableLayoutGroup(this));

        internal override Control Host => panel;

        internal override bool Stretches => layoutMode != LayoutMode.Table && items.Any(i => i.IsVisible && i.Stretches);

        internal override int PreferredHeight
        {
            get
            {
                var frame = Frame;
                int content;
                if (layoutMode == LayoutMode.Table)
                {
                    content = OptionsTableLayoutGroup.RowDefinitions.Sum(r => r.SizeType == SizeType.Absolute ? (int)r.Height : (int)RowDefinition.DefaultHeight);
                }
                else
                {
                    var shown = items.Where(i => i.IsVisible).ToList();
                    content = shown.Sum(i => i.PreferredHeight) + Math.Max(0, shown.Count - 1) * Spacing;
                }

                return frame.Top + content + frame.Bottom;
            }
        }

        internal override int PreferredWidth => Frame.Horizontal + items.Where(i => i.IsVisible).Select(i => i.PreferredWidth).DefaultIfEmpty(0).Max();

        /// <summary>Space taken by the frame and caption on each side.</summary>
        private Padding Frame
        {
            get
            {
                if (!groupBordersVisible)
                {
                    return new Padding(0);
                }

                var top = TextVisible ? panel.Font.Height + FramePadding : FramePadding;
                return new Padding(FramePadding, top, FramePadding, FramePadding);
            }
        }

        public LayoutControlItem AddItem()
        {
            return AddItem(string.Empty);
        }

        public LayoutControlItem AddItem(string text)
        {
            return AddItem(text, null);
        }

        public LayoutControlItem AddItem(string text, Control control)
        {
            var item = new LayoutControlItem { Text = text };
            if (control != null)
            {
                item.Control = control;
            }

            Insert(item, null, InsertType.Bottom);
            return item;
        }

        /// <summary>Adds an item next to <paramref name="baseItem"/> (one of this group's items).</summary>
        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem, InsertType insertType)
        {
            var item = new LayoutControlItem { Text = text };
            if (control != null)
            {
                item.Control = control;
            }

            Insert(item, baseItem, insertType);
            return item;
        }

        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem)
        {
            return AddItem(text, control, baseItem, InsertType.Bottom);
        }

        public LayoutControlItem AddItem(LayoutControlItem newItem, BaseLayoutItem baseItem)
        {
            return AddItem(newItem, baseItem, InsertType.Bottom);
        }

        /// <summary>Adds an existing item of any kind next to <paramref name="baseItem"/>.</summary>
        public BaseLayoutItem AddItem(BaseLayoutItem newItem, BaseLayoutItem baseItem, InsertType insertType)
        {
            Insert(newItem, baseItem, insertType);
            return newItem;
        }

        public LayoutControlItem AddItem(LayoutControlItem newItem)
        {
            Insert(newItem, null, InsertType.Bottom);
            return newItem;
        }

        /// <summary>Adds an existing item next to <paramref name="baseItem"/>.</summary>
        public LayoutControlItem AddItem(LayoutControlItem newItem, BaseLayoutItem baseItem, InsertType insertType)
        {
            Insert(newItem, baseItem, insertType);
            return newItem;
        }

        public LayoutControlGroup AddGroup(BaseLayoutItem baseItem)
        {
            return AddGroup(string.Empty, baseItem, InsertType.Bottom);
        }

        public LayoutControlGroup AddGroup(string text, BaseLayoutItem baseItem)
        {
            return AddGroup(text, baseItem, InsertType.Bottom);
        }

        public LayoutControlGroup AddGroup(string text, BaseLayoutItem baseItem, InsertType insertType)
        {
            var group = new LayoutControlGroup { Text = text };
            Insert(group, baseItem, insertType);
            return group;
        }

        public LayoutControlGroup AddGroup()
        {
            return AddGroup(string.Empty);
        }

        public LayoutControlGroup AddGroup(string text)
        {
            var group = new LayoutControlGroup { Text = text };
            Insert(group, null, InsertType.Bottom);
            return group;
        }

        /// <summary>Adds a group next to <paramref name="baseItem"/> (one of this group's items).</summary>
        public LayoutControlGroup AddGroup(BaseLayoutItem baseItem, InsertType insertType)
        {
            var group = new LayoutControlGroup();
            Insert(group, baseItem, insertType);
            return group;
        }

        /// <summary>Top and Left put the new item before the base item, Bottom and Right after it.</summary>
        internal void Insert(BaseLayoutItem item, BaseLayoutItem baseItem, InsertType insertType)
        {
            var index = baseItem == null ? -1 : items.IndexOf(baseItem);
            if (index < 0)
            {
                index = items.Count;
            }
            else if (insertType == InsertType.Bottom || insertType == InsertType.Right)
            {
                // Left and Right only choose the slot before or after the base item, since items
                // are stacked. A null base item, or one that is not in this group, appends the new
                // item at the end.
                index++;
            }

            items.Insert(index, item);
            item.Parent = this;
            item.Host.Visible = item.IsVisible;
            Relayout();
        }

        internal void Remove(BaseLayoutItem item)
        {
            if (items.Remove(item))
            {
                item.Host.Parent = null;
                item.Parent = null;
                Relayout();
            }
        }

        internal void RemoveItemsInRow(int rowIndex)
        {
            foreach (var item in items.Where(i => i.OptionsTableLayoutItem.RowIndex == rowIndex).ToList())
            {
                items.Remove(item);
                item.Host.Parent = null;
                item.Parent = null;
            }
        }

        /// <summary>Lays the group out again, and its parents, whose heights may follow it.</summary>
        internal void Relayout()
        {
            if (arranging)
            {
                return;
            }

            panel.PerformLayout();
            panel.Invalidate();
            if (Parent != null)
            {
                Parent.Relayout();
            }
            else
            {
                panel.Parent?.PerformLayout();
            }
        }

        private void Arrange()
        {
            arranging = true;
            try
            {
                var frame = Frame;
                var bounds = panel.ClientRectangle;
                var content = new Rectangle(bounds.Left + frame.Left, bounds.Top + frame.Top,
                    Math.Max(0, bounds.Width - frame.Horizontal), Math.Max(0, bounds.Height - frame.Vertical));
                if (layoutMode == LayoutMode.Table)
                {
                    ArrangeTable(content);
                }
                else
                {
                    ArrangeStack(content);
                }
            }
            finally
            {
                arranging = false;
            }
        }

        private void ArrangeStack(Rectangle content)
        {
            table.Visible = false;
            var shown = items.Where(i => i.IsVisible).ToList();
            var fixedHeight = shown.Where(i => !i.Stretches).Sum(i => i.PreferredHeight) + Math.Max(0, shown.Count - 1) * Spacing;
            var stretching = shown.Count(i => i.Stretches);
            // Example: content height 200 with three shown items, fixed ones of 30 and 20 and one
            // stretching item, gives fixedHeight = 50 + 2 * 2 = 54 and share = (200 - 54) / 1 =
            // 146. With several stretching items, integer division drops the remainder.
            var share = stretching == 0 ? 0 : Math.Max(0, content.Height - fixedHeight) / stretching;
            var y = content.Top;
            foreach (var item in items)
            {
                if (item.Host.Parent != panel)
                {
                    item.Host.Parent = panel;
                }

                if (!item.IsVisible)
                {
                    continue;
                }

                var height = item.Stretches ? Math.Max(share, item.PreferredHeight) : item.PreferredHeight;
                item.Host.SetBounds(content.Left, y, content.Width, height);
                y += height + Spacing;
            }
        }

        private void ArrangeTable(Rectangle content)
        {
            var options = OptionsTableLayoutGroup;
            table.SuspendLayout();
            table.Visible = true;
            table.Bounds = content;
            table.RowCount = options.RowCount;
            table.ColumnCount = options.ColumnCount;
            table.RowStyles.Clear();
            foreach (var row in options.RowDefinitions)
            {
                table.RowStyles.Add(new RowStyle(row.SizeType, (float)row.Height));
            }

            table.ColumnStyles.Clear();
            foreach (var column in options.ColumnDefinitions)
            {
                table.ColumnStyles.Add(new ColumnStyle(column.SizeType, (float)column.Width));
            }

            foreach (var item in items)
            {
                if (item.Host.Parent != table)
                {
                    item.Host.Parent = table;
                }

                item.Host.Dock = DockStyle.Fill;
                item.Host.Margin = System.Windows.Forms.Padding.Empty;
                table.SetCellPosition(item.Host, new TableLayoutPanelCellPosition(item.OptionsTableLayoutItem.ColumnIndex, item.OptionsTableLayoutItem.RowIndex));
            }

            table.ResumeLayout(true);
        }

        /// <summary>The WinForms Panel that shows the group and draws its frame and caption.</summary>
        private sealed class GroupPanel : Panel
        {
            private readonly LayoutControlGroup group;

            public GroupPanel(LayoutControlGroup group)
            {
                this.group = group;
                Margin = Padding.Empty;
                ResizeRedraw = true;
            }

            protected override void OnLayout(LayoutEventArgs levent)
            {
                base.OnLayout(levent);
                group.Arrange();
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                if (!group.groupBordersVisible)
                {
                    return;
                }

                // The frame is a plain ControlDark rectangle and the caption uses the panel's Font
                // and ForeColor. AppearanceGroup, GroupStyle and skins are not used, unlike
                // DevExpress.
                var captionHeight = group.TextVisible ? Font.Height : 0;
                var frame = new Rectangle(1, 1 + captionHeight / 2, Width - 3, Height - 3 - captionHeight / 2);
                using (var pen = new Pen(SystemColors.ControlDark))
                {
                    e.Graphics.DrawRectangle(pen, frame);
                }

                if (group.TextVisible && !string.IsNullOrEmpty(group.Text))
                {
                    var size = TextRenderer.MeasureText(group.Text, Font);
                    var captionBounds = new Rectangle(8, 1, size.Width, size.Height);
                    using (var back = new SolidBrush(BackColor))
                    {
                        e.Graphics.FillRectangle(back, captionBounds);
                    }

                    TextRenderer.DrawText(e.Graphics, group.Text, Font, captionBounds, ForeColor);
                }
            }
        }
    }
}
