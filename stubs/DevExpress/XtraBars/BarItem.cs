// Stand-in for DevExpress.XtraBars.BarItem (no registry serves DevExpress): a command of a
// ribbon or status bar. Each place that shows the item (a link) gets a WinForms control or tool
// strip item from it, which follows the item's caption, image, Enabled and Visibility.
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace DevExpress.XtraBars
{
    public class BarItem : Component
    {
        private readonly List<Action> linkUpdates = new List<Action>();
        private string caption;
        private bool enabled = true;
        private BarItemVisibility visibility = BarItemVisibility.Always;

        public BarItem()
        {
            ImageOptions.Changed += (s, e) => UpdateLinks();
        }

        public event ItemClickEventHandler ItemClick;

        public int Id { get; set; }

        public string Caption
        {
            get => caption;
            set
            {
                caption = value;
                UpdateLinks();
            }
        }

        public bool Enabled
        {
            get => enabled;
            set
            {
                enabled = value;
                UpdateLinks();
            }
        }

        public BarItemVisibility Visibility
        {
            get => visibility;
            set
            {
                visibility = value;
                UpdateLinks();
            }
        }

        public BarItemLinkAlignment Alignment { get; set; }

        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();

        /// <summary>Shown on the ribbon and in menus; Never hides every link.</summary>
        internal bool IsVisible => visibility != BarItemVisibility.Never;

        /// <summary>Raises ItemClick, as a click on one of the item's links does.</summary>
        public void PerformClick()
        {
            if (enabled)
            {
                ItemClick?.Invoke(this, new ItemClickEventArgs(this));
            }
        }

        /// <summary>Registers how a link shows the item; it runs now and after each change.</summary>
        internal void AddLink(Action update)
        {
            linkUpdates.Add(update);
            update();
        }

        private void UpdateLinks()
        {
            foreach (var update in linkUpdates)
            {
                update();
            }
        }
    }
}
