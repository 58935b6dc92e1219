// Stand-in for DevExpress.XtraEditors.ButtonEdit (no registry serves DevExpress): a TextEdit with
// the buttons of its Properties shown as WinForms buttons at its right edge; a click raises the
// Properties' ButtonClick. With TextEditStyle HideTextEditor or DisableTextEditor the text is read-only.
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class ButtonEdit : TextEdit
    {
        public ButtonEdit()
            : this(new RepositoryItemButtonEdit())
        {
        }

        protected ButtonEdit(RepositoryItemButtonEdit properties)
        {
            Properties = properties;
        }

        public new RepositoryItemButtonEdit Properties { get; }

        public void PerformClick(EditorButton button)
        {
            Properties.PerformButtonClick(this, button);
        }

        protected override void OnHandleCreated(System.EventArgs e)
        {
            base.OnHandleCreated(e);
            // The WinForms buttons are built only here or on an explicit CreateButtons call, so
            // later changes to Properties.Buttons stay unseen, unlike DevExpress, which updates
            // the editor's buttons as the collection changes.
            CreateButtons();
        }

        /// <summary>Puts one WinForms button per visible editor button at the right edge.</summary>
        protected void CreateButtons()
        {
            foreach (var old in Controls.OfType<Button>().ToList())
            {
                Controls.Remove(old);
                old.Dispose();
            }

            ReadOnly = Properties.ReadOnly || Properties.TextEditStyle != TextEditStyles.Standard;
            // Buttons with IsLeft set are still docked at the right edge in this stub, while
            // DevExpress places them at the editor's left edge.
            foreach (var editorButton in Properties.Buttons.Where(b => b.Visible).Reverse())
            {
                var button = new Button
                {
                    Dock = DockStyle.Right,
                    Width = editorButton.Width > 0 ? editorButton.Width : ClientSize.Height + 2,
                    Text = editorButton.ImageOptions.Image == null ? editorButton.Caption ?? Glyph(editorButton.Kind) : string.Empty,
                    Image = editorButton.ImageOptions.Image,
                    Enabled = editorButton.Enabled,
                    Cursor = Cursors.Default,
                    FlatStyle = FlatStyle.Flat,
                    Tag = editorButton,
                };
                button.FlatAppearance.BorderSize = 0;
                button.Click += (s, e) => PerformClick(editorButton);
                Controls.Add(button);
            }
        }

        private static string Glyph(ButtonPredefines kind)
        {
            switch (kind)
            {
                case ButtonPredefines.Combo:
                case ButtonPredefines.DropDown:
                    return "\u25BE";
                case ButtonPredefines.Close:
                case ButtonPredefines.Delete:
                case ButtonPredefines.Clear:
                    return "\u00D7";
                case ButtonPredefines.Plus:
                    return "+";
                case ButtonPredefines.Minus:
                    return "-";
                case ButtonPredefines.Search:
                    return "\u2315";
                default:
                    return "\u2026";
            }
        }
    }
}
