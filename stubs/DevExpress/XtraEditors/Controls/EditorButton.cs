// Stand-in for DevExpress.XtraEditors.Controls.EditorButton (no registry serves DevExpress): a
// button of a button editor: its kind, caption, image and colours.
using System;
using DevExpress.Utils;

namespace DevExpress.XtraEditors.Controls
{
    public class EditorButton
    {
        public EditorButton()
        {
        }

        public EditorButton(ButtonPredefines kind)
        {
            Kind = kind;
        }

        public EditorButton(ButtonPredefines kind, string caption)
            : this(kind)
        {
            Caption = caption;
        }

        /// <summary>The designer's full form; the appearances given are copied.</summary>
        public EditorButton(ButtonPredefines kind, string caption, int width, bool enabled, bool visible, bool isLeft, EditorButtonImageOptions imageOptions, KeyShortcut shortcut, AppearanceObject appearance, AppearanceObject appearanceHovered, AppearanceObject appearancePressed, AppearanceObject appearanceDisabled, string toolTip, object tag, object superTip, ToolTipAnchor toolTipAnchor)
            : this(kind, caption)
        {
            // This stub copies only the image out of imageOptions and ignores the four appearance
            // arguments, superTip and toolTipAnchor, which DevExpress assigns to the button.
            Width = width;
            Enabled = enabled;
            Visible = visible;
            IsLeft = isLeft;
            ImageOptions.Image = imageOptions?.Image;
            Shortcut = shortcut;
            ToolTip = toolTip;
            Tag = tag;
        }

        public KeyShortcut Shortcut { get; set; }

        public event EventHandler Click;

        public ButtonPredefines Kind { get; set; }

        public string Caption { get; set; }

        public bool Visible { get; set; } = true;

        public bool Enabled { get; set; } = true;

        public bool IsLeft { get; set; }

        public int Width { get; set; } = -1;

        public object Tag { get; set; }

        public string ToolTip { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public AppearanceObject AppearancePressed { get; } = new AppearanceObject();

        public EditorButtonImageOptions ImageOptions { get; } = new EditorButtonImageOptions();

        internal void PerformClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
        }
    }

    public class EditorButtonImageOptions
    {
        public System.Drawing.Image Image { get; set; }
    }

    public class EditorButtonCollection : System.Collections.ObjectModel.Collection<EditorButton>
    {
        public void AddRange(EditorButton[] buttons)
        {
            foreach (var button in buttons)
            {
                Add(button);
            }
        }
    }

    public class ButtonPressedEventArgs : EventArgs
    {
        public ButtonPressedEventArgs(EditorButton button)
        {
            Button = button;
        }

        public EditorButton Button { get; }
    }

    public delegate void ButtonPressedEventHandler(object sender, ButtonPressedEventArgs e);
}
