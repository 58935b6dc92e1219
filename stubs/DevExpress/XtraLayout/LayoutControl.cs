// Stand-in for DevExpress.XtraLayout.LayoutControl (no registry serves DevExpress): a WinForms
// Panel whose Root group fills it and arranges the layout's items (see LayoutControlGroup).
using System.ComponentModel;
using System.Windows.Forms;
using Padding = System.Windows.Forms.Padding;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    public class LayoutControl : Panel, ISupportInitialize
    {
        public LayoutControl()
        {
            Root = new LayoutControlGroup { GroupBordersVisible = false, TextVisible = false };
            Root.Host.Dock = DockStyle.Fill;
            Padding = new Padding(4);
            Controls.Add(Root.Host);
        }

        public LayoutControlGroup Root { get; }

        public OptionsFocus OptionsFocus { get; } = new OptionsFocus();

        public LayoutControlItem AddItem()
        {
            return Root.AddItem();
        }

        public LayoutControlItem AddItem(string text)
        {
            return Root.AddItem(text);
        }

        public LayoutControlItem AddItem(string text, Control control)
        {
            return Root.AddItem(text, control);
        }

        /// <summary>Adds an item next to <paramref name="baseItem"/>, in the group that holds it.</summary>
        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddItem(text, control, baseItem, insertType);
        }

        public LayoutControlGroup AddGroup(string text)
        {
            return Root.AddGroup(text);
        }

        /// <summary>Adds a group next to <paramref name="baseItem"/>, in the group that holds it.</summary>
        public LayoutControlGroup AddGroup(BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddGroup(baseItem, insertType);
        }

        public void BeginInit()
        {
            SuspendLayout();
        }

        public void EndInit()
        {
            ResumeLayout(true);
        }
    }
}
