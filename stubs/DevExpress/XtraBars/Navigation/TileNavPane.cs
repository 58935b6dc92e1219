// Stand-in for DevExpress.XtraBars.Navigation.TileNavPane and its elements (no registry serves
// DevExpress): a menu bar built on a WinForms ToolStrip. A NavButton is a tool strip button, a
// TileNavCategory a drop-down of its items (an item with sub items opens them as a sub menu);
// the main button drops down the default category. Choosing an item selects it (raising
// SelectedElementChanged) and raises its ElementClick.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;

namespace DevExpress.XtraBars.Navigation
{
    public class TileNavPane : ToolStrip, ISupportInitialize
    {
        private readonly TileNavPaneViewInfo viewInfo;
        private NavElement selectedElement;
        private int updateLevel;

        public TileNavPane()
        {
            GripStyle = ToolStripGripStyle.Hidden;
            viewInfo = new TileNavPaneViewInfo(this);
            Buttons = new NavButtonCollection(ShowButtons);
            DefaultCategory = new TileNavCategory { Owner = this };
        }

        public event TileNavElementEventHandler SelectedElementChanged;

        public NavButtonCollection Buttons { get; }

        public TileNavCategory DefaultCategory { get; }

        public TileNavPaneMainButtonBehavior MainButtonBehavior { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public TileNavPaneDropDownOptions OptionsPrimaryDropDown { get; } = new TileNavPaneDropDownOptions();

        public TileNavPaneDropDownOptions OptionsSecondaryDropDown { get; } = new TileNavPaneDropDownOptions();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        /// <summary>The layout of the buttons; its Buttons list holds one entry a shown button.</summary>
        public TileNavPaneViewInfo ViewInfo => viewInfo;

        public NavElement SelectedElement
        {
            get => selectedElement;
            set
            {
                if (selectedElement == value)
                {
                    return;
                }

                selectedElement = value;
                if (updateLevel == 0 || value != null)
                {
                    SelectedElementChanged?.Invoke(this, new TileNavElementEventArgs(value as TileNavElement));
                }
            }
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            ShowButtons();
        }

        public new void BeginUpdate()
        {
            updateLevel++;
        }

        public new void EndUpdate()
        {
            if (updateLevel > 0)
            {
                updateLevel--;
            }
        }

        public TileNavPaneHitInfo CalcHitInfo(Point point)
        {
            var info = viewInfo.ButtonList.FirstOrDefault(b => b.Bounds.Contains(point));
            return new TileNavPaneHitInfo(info);
        }

        protected virtual void OnDropDownShown(NavElement element)
        {
        }

        protected virtual void OnDropDownHidden(NavElement element)
        {
        }

        internal void Select(TileNavElement element)
        {
            SelectedElement = element;
            element.RaiseClick();
        }

        internal void ShowButtons()
        {
            foreach (var old in Items.Cast<ToolStripItem>().ToArray())
            {
                old.Dispose();
            }

            Items.Clear();
            viewInfo.ButtonList.Clear();
            foreach (var button in Buttons)
            {
                var element = (NavElement)button;
                ToolStripItem toolItem;
                var category = element as TileNavCategory ?? (element is NavButton main && main.IsMain ? DefaultCategory : null);
                if (category != null)
                {
                    var dropDown = new ToolStripDropDownButton();
                    dropDown.DropDownOpening += (s, e) => FillItems(dropDown.DropDownItems, category.Items);
                    dropDown.DropDownOpened += (s, e) => OnDropDownShown(element);
                    dropDown.DropDownClosed += (s, e) => OnDropDownHidden(element);
                    dropDown.DropDownItems.Add(new ToolStripSeparator());
                    toolItem = dropDown;
                }
                else
                {
                    toolItem = new ToolStripButton();
                    toolItem.Click += (s, e) => element.RaiseClick();
                }

                toolItem.Text = element.Caption;
                toolItem.Image = element.ImageOptions.Image;
                toolItem.Alignment = button.Alignment == NavButtonAlignment.Right ? ToolStripItemAlignment.Right : ToolStripItemAlignment.Left;
                if (!element.Appearance.BackColor.IsEmpty)
                {
                    toolItem.BackColor = element.Appearance.BackColor;
                }

                element.ToolStripItem = toolItem;
                Items.Add(toolItem);
                viewInfo.ButtonList.Add(new TileNavButtonViewInfo(element, toolItem));
            }
        }

        private void FillItems(ToolStripItemCollection target, IEnumerable<TileNavItem> items)
        {
            target.Clear();
            foreach (var item in items)
            {
                var menuItem = new ToolStripMenuItem(item.Caption, item.ImageOptions.Image);
                var current = item;
                menuItem.Click += (s, e) => Select(current);
                foreach (var sub in item.SubItems)
                {
                    var subMenu = new ToolStripMenuItem(sub.Caption, sub.ImageOptions.Image);
                    var currentSub = sub;
                    subMenu.Click += (s, e) => Select(currentSub);
                    menuItem.DropDownItems.Add(subMenu);
                }

                target.Add(menuItem);
            }
        }
    }

    public class TileNavPaneDropDownOptions
    {
        public Color BackColor { get; set; }

        public TileNavItemAppearances AppearanceItem { get; } = new TileNavItemAppearances();
    }

    public class TileNavItemAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();

        public AppearanceObject Hovered { get; } = new AppearanceObject();

        public AppearanceObject Selected { get; } = new AppearanceObject();
    }

    /// <summary>The layout of a tile nav pane: where each button is shown.</summary>
    public class TileNavPaneViewInfo
    {
        private readonly TileNavPane pane;

#pragma warning disable IDE0044
        // Read by callers by name through reflection.
        private readonly List<TileNavButtonViewInfo> Buttons = new List<TileNavButtonViewInfo>();
#pragma warning restore IDE0044

        internal TileNavPaneViewInfo(TileNavPane pane)
        {
            this.pane = pane;
        }

        internal List<TileNavButtonViewInfo> ButtonList => Buttons;

        /// <summary>Lays the buttons out in the bounds, so their view infos have their places.</summary>
        public void Calc(Rectangle bounds)
        {
            // The bounds argument is ignored: the tool strip lays its items out in its own client
            // area. DevExpress computes the layout within the bounds it is given.
            pane.PerformLayout();
        }
    }

    public class TileNavButtonViewInfo
    {
        private readonly ToolStripItem item;

        internal TileNavButtonViewInfo(NavElement element, ToolStripItem item)
        {
            Element = element;
            this.item = item;
        }

        public NavElement Element { get; }

        public Rectangle Bounds => item.Bounds;

        public Point Location => item.Bounds.Location;

        public Size Size => item.Bounds.Size;

        /// <summary>Where the button's image is drawn.</summary>
        public Rectangle GlyphBounds => item.Image == null ? Rectangle.Empty
            : new Rectangle(item.Bounds.X + item.Padding.Left + 3, item.Bounds.Y + (item.Bounds.Height - item.Image.Height) / 2, item.Image.Width, item.Image.Height);
    }

    public class TileNavPaneHitInfo
    {
        internal TileNavPaneHitInfo(TileNavButtonViewInfo buttonInfo)
        {
            ButtonInfo = buttonInfo;
        }

        public bool InButton => ButtonInfo != null;

        public TileNavButtonViewInfo ButtonInfo { get; }
    }

    public interface INavButton
    {
        NavButtonAlignment Alignment { get; set; }

        string Caption { get; set; }

        Image Glyph { get; set; }
    }

    public interface ITileNavButton : INavButton
    {
    }

    /// <summary>The buttons of a tile nav pane, left to right; the pane shows them again after each change.</summary>
    public class NavButtonCollection : Collection<ITileNavButton>
    {
        private readonly Action changed;

        internal NavButtonCollection(Action changed)
        {
            this.changed = changed;
        }

        public void Add(NavButton button)
        {
            Add((ITileNavButton)button);
        }

        protected override void InsertItem(int index, ITileNavButton item)
        {
            base.InsertItem(index, item);
            changed();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            changed();
        }
    }

    public class NavElement : Component
    {
        private string caption;

        public event NavElementClickEventHandler ElementClick;

        public string Name { get; set; }

        public object Tag { get; set; }

        public string Caption
        {
            get => caption;
            set
            {
                caption = value;
                if (ToolStripItem != null)
                {
                    ToolStripItem.Text = value;
                }
            }
        }

        public NavElementImageOptions ImageOptions { get; } = new NavElementImageOptions();

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public AppearanceObject AppearanceHovered { get; } = new AppearanceObject();

        public NavButtonAlignment Alignment { get; set; }

        public Image Glyph
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        internal ToolStripItem ToolStripItem { get; set; }

        internal void RaiseClick()
        {
            ElementClick?.Invoke(this, new NavElementEventArgs(this));
        }
    }

    public class NavElementImageOptions
    {
        public Image Image { get; set; }
    }

    public class NavButton : NavElement, ITileNavButton
    {
        public bool IsMain { get; set; }

        /// <summary>Where the pane shows this button (null while it is not shown).</summary>
        internal TileNavButtonViewInfo ViewInfo => Owner?.ViewInfo?.ButtonList.FirstOrDefault(b => b.Element == this);

        internal TileNavPane Owner => ToolStripItem?.Owner as TileNavPane;
    }

    public class TileNavElement : NavElement
    {
        public TileNavTile Tile { get; } = new TileNavTile();
    }

    public class TileNavCategory : TileNavElement, ITileNavButton
    {
        public List<TileNavItem> Items { get; } = new List<TileNavItem>();

        internal TileNavPane Owner { get; set; }
    }

    public class TileNavItem : TileNavElement
    {
        public List<TileNavSubItem> SubItems { get; } = new List<TileNavSubItem>();
    }

    public class TileNavSubItem : TileNavElement
    {
    }

    /// <summary>The tile an element shows in a drop-down: its text and image elements (kept for the
    /// caller; the drop-down shows the element's caption and image).</summary>
    public class TileNavTile
    {
        public List<object> Elements { get; } = new List<object>();

        public TileNavTileDropDownOptions DropDownOptions { get; } = new TileNavTileDropDownOptions();
    }

    public class TileNavTileDropDownOptions
    {
        public Color BeakColor { get; set; }
    }

    public delegate void NavElementClickEventHandler(object sender, NavElementEventArgs e);

    public class NavElementEventArgs : EventArgs
    {
        public NavElementEventArgs(NavElement element)
        {
            Element = element;
        }

        public NavElement Element { get; }
    }

    public delegate void TileNavElementEventHandler(object sender, TileNavElementEventArgs e);

    public class TileNavElementEventArgs : EventArgs
    {
        public TileNavElementEventArgs(TileNavElement element)
        {
            Element = element;
        }

        public TileNavElement Element { get; }
    }

    public enum NavButtonAlignment
    {
        Default,
        Left,
        Right,
    }

    public enum TileNavPaneMainButtonBehavior
    {
        Default,
        ShowCategories,
        SelectFirstItem,
    }
}
