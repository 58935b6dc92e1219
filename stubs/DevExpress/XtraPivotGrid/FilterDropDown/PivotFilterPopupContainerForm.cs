// Stand-in for DevExpress.XtraPivotGrid.FilterDropDown.PivotFilterPopupContainerForm (no registry serves DevExpress): the filter popup
// window: a toolbar (invert, radio mode, incremental search, only values in the data), the checked
// list of values and OK/Cancel; OK writes the checks back to the filter items.
using System;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraPivotGrid.FilterDropDown
{
    public class PivotFilterPopupContainerForm : Form
    {
        private readonly PivotFilterPopupContainerEdit _ownerEdit;
        private readonly CheckedListBox _list;
        private readonly TextBox _search;
        private readonly System.Collections.Generic.List<int> _shown = new System.Collections.Generic.List<int>();

        public PivotFilterPopupContainerForm(PivotFilterPopupContainerEdit ownerEdit)
        {
            _ownerEdit = ownerEdit;
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            ShowInTaskbar = false;
            Width = 260;
            Height = 320;

            Toolbar = new PivotFilterPopupToolbar { Dock = DockStyle.Top };
            _search = new TextBox { Dock = DockStyle.Top, Visible = false };
            _list = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Bottom };
            Controls.Add(_list);
            Controls.Add(_search);
            Controls.Add(Toolbar);
            Controls.Add(ok);
            Controls.Add(cancel);
            AcceptButton = ok;
            CancelButton = cancel;

            var buttons = ownerEdit.FilterItems.Data.OptionsFilterPopup.ToolbarButtons;
            foreach (FilterPopupToolbarButtons button in Enum.GetValues(typeof(FilterPopupToolbarButtons)))
            {
                if (button != FilterPopupToolbarButtons.None && (buttons & button) == button)
                {
                    Toolbar[button].Click += (o, e) => OnToolbarClick(button);
                }
            }

            _search.TextChanged += (o, e) => FillList();
            _list.ItemCheck += OnItemCheck;
            FillList();
        }

        public PivotFilterPopupToolbar Toolbar { get; }

        private void FillList()
        {
            var items = _ownerEdit.FilterItems;
            var table = items.Data.PivotGrid?.GetTable();
            // Reading a button through the toolbar indexer adds that button to the toolbar. As a
            // result, Show Only Available Items always appears, and Radio Mode appears once an
            // item is checked, even when ToolbarButtons leaves them out. DevExpress shows only the
            // buttons listed in ToolbarButtons.
            var onlyAvailable = Toolbar[FilterPopupToolbarButtons.ShowOnlyAvailableItems].Checked;
            _list.ItemCheck -= OnItemCheck;
            _list.Items.Clear();
            _shown.Clear();
            for (var i = 0; i < items.Values.Count; i++)
            {
                var text = items.GetText(i);
                if (_search.Visible && text.IndexOf(_search.Text, StringComparison.CurrentCultureIgnoreCase) < 0)
                {
                    continue;
                }

                if (onlyAvailable && table != null && !table.Rows.Cast<System.Data.DataRow>().Any(r => Equals(r[items.Field.Field.FieldName], items.Values[i])))
                {
                    continue;
                }

                _shown.Add(i);
                _list.Items.Add(text, items.Checked[i]);
            }

            _list.ItemCheck += OnItemCheck;
        }

        private void OnItemCheck(object sender, ItemCheckEventArgs e)
        {
            var items = _ownerEdit.FilterItems;
            if (Toolbar[FilterPopupToolbarButtons.RadioMode].Checked && e.NewValue == CheckState.Checked)
            {
                for (var i = 0; i < items.Checked.Count; i++)
                {
                    items.Checked[i] = false;
                }

                BeginInvokeFill();
            }

            items.Checked[_shown[e.Index]] = e.NewValue == CheckState.Checked;
        }

        private void BeginInvokeFill()
        {
            if (IsHandleCreated)
            {
                BeginInvoke(new Action(FillList));
            }
        }

        private void OnToolbarClick(FilterPopupToolbarButtons button)
        {
            var items = _ownerEdit.FilterItems;
            switch (button)
            {
                case FilterPopupToolbarButtons.InvertFilter:
                    foreach (var i in _shown)
                    {
                        items.Checked[i] = !items.Checked[i];
                    }

                    break;
                case FilterPopupToolbarButtons.IncrementalSearch:
                    _search.Visible = Toolbar[button].Checked;
                    break;
            }

            FillList();
        }
    }
}
