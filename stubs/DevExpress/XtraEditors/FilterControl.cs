// Stand-in for DevExpress.XtraEditors.FilterControl (no registry serves DevExpress): edits a filter
// in the criteria language: a WinForms list of the filter columns (a double click inserts a
// condition on the column) above a text box with the criteria. FilterChanged is raised when the
// text changes to a criteria that parses.
using System;
using System.Windows.Forms;
using DevExpress.Data.Filtering;
using DevExpress.XtraEditors.Filtering;

namespace DevExpress.XtraEditors
{
    public class FilterControl : UserControl
    {
        private readonly ListBox columns = new ListBox { Dock = DockStyle.Top, Height = 80, IntegralHeight = false };
        private readonly TextBox criteria = new TextBox { Dock = DockStyle.Fill, Multiline = true, ScrollBars = ScrollBars.Vertical };
        private bool setting;

        public FilterControl()
        {
            Controls.Add(criteria);
            Controls.Add(columns);
            columns.DisplayMember = nameof(FilterColumn.ColumnCaption);
            columns.DoubleClick += (s, e) => InsertCondition(columns.SelectedItem as FilterColumn);
            criteria.TextChanged += (s, e) => OnCriteriaTextChanged();
            FilterColumns.Changed += (s, e) => RefreshColumns();
        }

        public event EventHandler FilterChanged;

        public FilterColumnCollection FilterColumns { get; } = new FilterColumnCollection();

        /// <summary>The filter as criteria-language text.</summary>
        public string FilterString
        {
            get => criteria.Text;
            set
            {
                setting = true;
                criteria.Text = value ?? string.Empty;
                setting = false;
            }
        }

        private void RefreshColumns()
        {
            columns.Items.Clear();
            foreach (var column in FilterColumns)
            {
                columns.Items.Add(column);
            }
        }

        private void InsertCondition(FilterColumn column)
        {
            if (column == null)
            {
                return;
            }

            var condition = "[" + column.FieldName + "] = ''";
            criteria.Text = string.IsNullOrWhiteSpace(criteria.Text) ? condition : criteria.Text + " And " + condition;
        }

        private void OnCriteriaTextChanged()
        {
            if (setting)
            {
                return;
            }

            if (string.IsNullOrWhiteSpace(criteria.Text) || CriteriaOperator.TryParse(criteria.Text) != null)
            {
                criteria.BackColor = System.Drawing.SystemColors.Window;
                FilterChanged?.Invoke(this, EventArgs.Empty);
            }
            else
            {
                criteria.BackColor = System.Drawing.Color.MistyRose;
            }
        }
    }
}
