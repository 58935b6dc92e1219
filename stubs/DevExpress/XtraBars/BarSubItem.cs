// Stand-in for DevExpress.XtraBars.BarSubItem, BarCheckItem, BarToggleSwitchItem and
// BarHeaderItem (no registry serves DevExpress): a bar item that opens a menu of its own links;
// one that holds a checked state (items of one GroupIndex other than 0 check one another out);
// a switch.
using System;

namespace DevExpress.XtraBars
{
    public class BarSubItem : BarItem
    {
        public BarSubItem()
        {
            ItemLinks = new BarItemLinkCollection(null, e => UpdateLinks());
        }

        public BarItemLinkCollection ItemLinks { get; }

        public BarItemLink AddItem(BarItem item)
        {
            return ItemLinks.Add(item);
        }
    }

    public class BarCheckItem : BarButtonItem
    {
        private bool isChecked;

        public BarCheckItem()
        {
        }

        public BarCheckItem(BarManager manager, bool isChecked)
        {
            this.isChecked = isChecked;
            manager?.Items.Add(this);
        }

        public event ItemClickEventHandler CheckedChanged;

        public bool Checked
        {
            get => isChecked;
            set
            {
                if (isChecked == value)
                {
                    return;
                }

                isChecked = value;
                if (value && GroupIndex != 0 && (Owner ?? Manager?.Items) != null)
                {
                    foreach (var other in Owner ?? Manager.Items)
                    {
                        if (other != this && other is BarCheckItem check && check.GroupIndex == GroupIndex)
                        {
                            check.Checked = false;
                        }
                    }
                }

                UpdateLinks();
                CheckedChanged?.Invoke(this, new ItemClickEventArgs(this));
            }
        }

        /// <summary>A click toggles the item before ItemClick is raised.</summary>
        internal override void OnClick()
        {
            Checked = GroupIndex != 0 || !Checked;
        }
    }

    public class BarToggleSwitchItem : BarCheckItem
    {
    }
}
