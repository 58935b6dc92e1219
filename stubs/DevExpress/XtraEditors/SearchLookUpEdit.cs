// Stand-in for DevExpress.XtraEditors.SearchLookUpEdit (no registry serves DevExpress): a TextEdit
// whose typed text searches the rows of its Properties' DataSource: the rows shown in a drop-down
// form by the popup view (a GridControl) are those whose text contains it. Clicking a row (or
// Enter) makes it the value (EditValueChanging may refuse it) and closes the drop-down.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraEditors
{
    public class SearchLookUpEdit : TextEdit
    {
        private Form popupForm;
        private GridControl grid;
        private object editValue;
        private bool settingText;

        public new event EventHandler EditValueChanged;
        public event ChangingEventHandler EditValueChanging;
        public event EventHandler Popup;

        public new RepositoryItemSearchLookUpEdit Properties { get; } = new RepositoryItemSearchLookUpEdit();

        public bool IsPopupOpen => popupForm != null && popupForm.Visible;

        public new object EditValue
        {
            get => editValue;
            set
            {
                editValue = value;
                settingText = true;
                Text = Properties.GetDisplayText(null, value);
                settingText = false;
                // Raised on every set, even with the value it already holds; DevExpress raises
                // EditValueChanged only when the value changes.
                EditValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>The drop-down form (created on first use).</summary>
        public Form GetPopupEditForm()
        {
            if (popupForm != null)
            {
                return popupForm;
            }

            popupForm = new Form
            {
                FormBorderStyle = FormBorderStyle.None,
                ShowInTaskbar = false,
                StartPosition = FormStartPosition.Manual,
                Size = new Size(Math.Max(Width, 250), 220),
            };
            grid = new GridControl { Dock = DockStyle.Fill };
            var view = Properties.PopupView;
            grid.MainView = view;
            grid.CellMouseClick += (s, e) =>
            {
                if (e.RowIndex >= 0)
                {
                    Choose(view.GetRow(e.RowIndex));
                }
            };
            popupForm.Controls.Add(grid);
            return popupForm;
        }

        public void ShowPopup()
        {
            var form = GetPopupEditForm();
            if (!ReferenceEquals(grid.DataSource, Properties.DataSource))
            {
                grid.DataSource = Properties.DataSource;
            }

            ((ColumnView)grid.MainView).FindFilterText = settingText ? string.Empty : Text;
            if (!form.Visible)
            {
                form.Location = PointToScreen(new Point(0, Height));
                form.Show(FindForm());
                Popup?.Invoke(this, EventArgs.Empty);
                Focus();
            }
        }

        private void ClosePopup()
        {
            popupForm?.Hide();
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            if (!settingText && Focused)
            {
                ShowPopup();
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Enter && IsPopupOpen)
            {
                var view = (ColumnView)grid.MainView;
                Choose(view.GetFocusedRow() ?? view.GetRow(0));
                e.Handled = true;
            }
            else if (e.KeyCode == Keys.Escape)
            {
                ClosePopup();
            }
        }

        private void Choose(object row)
        {
            if (row == null)
            {
                return;
            }

            var value = string.IsNullOrEmpty(Properties.ValueMember) ? row : System.ComponentModel.TypeDescriptor.GetProperties(row).Find(Properties.ValueMember, true)?.GetValue(row);
            var args = new ChangingEventArgs(editValue, row);
            EditValueChanging?.Invoke(this, args);
            ClosePopup();
            if (!args.Cancel)
            {
                EditValue = value;
            }
        }
    }
}
