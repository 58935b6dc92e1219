// Stand-in for DevExpress.XtraLayout.BaseLayoutItem (no registry serves DevExpress): what items
// and groups of a layout share: text, visibility and the WinForms control that shows them.
using System.Windows.Forms;
using Padding = DevExpress.XtraLayout.Utils.Padding;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    public abstract class BaseLayoutItem
    {
        private string text;
        private bool textVisible = true;
        private LayoutVisibility visibility = LayoutVisibility.Always;

        public string Text
        {
            get => text;
            set
            {
                text = value;
                OnAppearanceChanged();
            }
        }

        public bool TextVisible
        {
            get => textVisible;
            set
            {
                textVisible = value;
                OnAppearanceChanged();
            }
        }

        public LayoutVisibility Visibility
        {
            get => visibility;
            set
            {
                visibility = value;
                Host.Visible = IsVisible;
                Parent?.Relayout();
            }
        }

        public LayoutControlGroup Parent
        {
            get => parent;
            internal set
            {
                parent = value;
                if (!paintHooked && Host != null)
                {
                    paintHooked = true;
                    Host.Paint += OnHostPaint;
                }
            }
        }

        private LayoutControlGroup parent;
        private bool paintHooked;

        public string Name { get; set; }

        /// <summary>Position and size as the designer gave them; the stand-in groups stack their items.</summary>
        public System.Drawing.Point Location { get; set; }

        public System.Drawing.Size Size { get; set; }

        public System.Drawing.Size MinSize { get; set; }

        public System.Drawing.Size MaxSize { get; set; }

        public SizeConstraintsType SizeConstraintsType { get; set; }

        public Padding Padding
        {
            get => padding;
            set
            {
                padding = value;
                Host.Padding = value;
            }
        }

        public Padding Spacing { get; set; }

        public DevExpress.Utils.Locations TextLocation { get; set; }

        public bool AllowHotTrack { get; set; }

        public int TextToControlDistance { get; set; } = 5;

        /// <summary>Moves the item next to <paramref name="target"/> in the target's group.</summary>
        public bool Move(BaseLayoutItem target, InsertType insertType, MoveType moveType)
        {
            var group = target?.Parent;
            if (group == null || target == this)
            {
                return false;
            }

            Parent?.Remove(this);
            group.Insert(this, target, insertType);
            return true;
        }

        public bool Move(BaseLayoutItem target, InsertType insertType)
        {
            return Move(target, insertType, MoveType.Inside);
        }

        public bool Move(DevExpress.XtraLayout.Customization.LayoutItemDragController controller)
        {
            return Move(controller.Target, controller.InsertType, MoveType.Inside);
        }

        public string CustomizationFormText { get; set; }

        public bool StartNewLine { get; set; }

        public DevExpress.Utils.AppearanceObject AppearanceItemCaption { get; } = new DevExpress.Utils.AppearanceObject();

        public BaseLayoutItemImageOptions ImageOptions { get; } = new BaseLayoutItemImageOptions();

        private Padding padding;

        public OptionsTableLayoutItem OptionsTableLayoutItem => optionsTableLayoutItem ?? (optionsTableLayoutItem = new OptionsTableLayoutItem(() => Parent?.Relayout()));

        private OptionsTableLayoutItem optionsTableLayoutItem;

        internal bool IsVisible => visibility != LayoutVisibility.Never;

        /// <summary>The control that shows the item inside its group.</summary>
        internal abstract Control Host { get; }

        /// <summary>The height the item asks for when stacked in a group.</summary>
        internal abstract int PreferredHeight { get; }

        /// <summary>The width the item needs at least (its caption and its control's MinimumSize).</summary>
        internal virtual int PreferredWidth => 0;

        /// <summary>True when the item takes a share of the height left over in its group.</summary>
        internal abstract bool Stretches { get; }

        /// <summary>Lets the layout control's CustomDraw handlers paint over the item.</summary>
        private void OnHostPaint(object sender, PaintEventArgs e)
        {
            for (var control = Host.Parent; control != null; control = control.Parent)
            {
                if (control is LayoutControl layoutControl)
                {
                    layoutControl.RaiseCustomDraw(new ItemCustomDrawEventArgs(this, Host, e.Graphics));
                    return;
                }
            }
        }

        /// <summary>Run when Text changes (a tab page follows its group's text).</summary>
        internal System.Action TextChangedAction { get; set; }

        internal virtual void OnAppearanceChanged()
        {
            TextChangedAction?.Invoke();
            Host.PerformLayout();
            Host.Invalidate();
            Parent?.Relayout();
        }
    }
}
