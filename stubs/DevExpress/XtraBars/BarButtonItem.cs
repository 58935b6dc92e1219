// Stand-in for DevExpress.XtraBars.BarButtonItem (no registry serves DevExpress): a bar item
// shown as a button; as a check button it stays pressed (Down) until clicked again, and with a
// drop-down style its drop-down part opens DropDownControl.
using System;

namespace DevExpress.XtraBars
{
    public class BarButtonItem : BarItem
    {
        private bool down;

        public BarButtonItem()
        {
        }

        public BarButtonItem(BarManager manager, string caption)
            : base(manager, caption)
        {
        }

        public BarButtonItem(BarManager manager, string caption, int imageIndex)
            : base(manager, caption)
        {
            ImageIndex = imageIndex;
        }

        public event ItemClickEventHandler DownChanged;

        public BarButtonStyle ButtonStyle { get; set; }

        /// <summary>Check buttons of one group index other than 0 release one another.</summary>
        public int GroupIndex { get; set; }

        public bool DropDownEnabled { get; set; } = true;

        public bool ActAsDropDown { get; set; }

        /// <summary>The index of the item's image in the bar manager's images.</summary>
        public int ImageIndex { get; set; } = -1;

        public PopupControlContainer DropDownControl { get; set; }

        /// <summary>Pressed (check buttons).</summary>
        public bool Down
        {
            get => down;
            set
            {
                if (down == value)
                {
                    return;
                }

                down = value;
                if (value && GroupIndex != 0 && Owner != null)
                {
                    foreach (var other in Owner)
                    {
                        if (other != this && other is BarButtonItem button && !(other is BarCheckItem) && button.GroupIndex == GroupIndex)
                        {
                            button.Down = false;
                        }
                    }
                }

                UpdateLinks();
                DownChanged?.Invoke(this, new ItemClickEventArgs(this));
            }
        }

        internal override void OnClick()
        {
            if (ButtonStyle == BarButtonStyle.Check || ButtonStyle == BarButtonStyle.CheckDropDown)
            {
                Down = GroupIndex != 0 || !Down;
            }
        }
    }

    public enum BarButtonStyle
    {
        Default,
        DropDown,
        Check,
        CheckDropDown,
    }
}
