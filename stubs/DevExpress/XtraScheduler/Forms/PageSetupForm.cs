// Stand-in for DevExpress.XtraScheduler.Forms.PageSetupForm (no registry serves DevExpress): the
// print setup of a scheduler: a format tab (print style and the range from/to) and a resources
// tab; Preview prints the chosen style and range through the scheduler's print preview.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraScheduler.Printing;
using DevExpress.XtraTab;

namespace DevExpress.XtraScheduler.Forms
{
    public class PageSetupForm : XtraForm
    {
#pragma warning disable IDE0044
        // Found by callers by name through reflection.
        private XtraTabControl xtraTabControl;
        private PageSetupFormatTabControl tabFormatControl;
#pragma warning restore IDE0044
        private readonly SchedulerControl control;

        public PageSetupForm(SchedulerControl control)
        {
            this.control = control;
            Text = "Page Setup";
            Width = 420;
            Height = 320;
            StartPosition = FormStartPosition.CenterParent;
            xtraTabControl = new XtraTabControl { Dock = DockStyle.Fill };
            var format = new XtraTabPage { Name = "tabPageFormat", Text = "Format" };
            tabFormatControl = new PageSetupFormatTabControl(control) { Dock = DockStyle.Fill };
            tabFormatControl.StyleChanged += (s, e) => OnSelectionPrintStyleChanged(s, e);
            format.Controls.Add(tabFormatControl);
            xtraTabControl.TabPages.Add(format);
            var resources = new XtraTabPage { Name = "tabPageResources", Text = "Resources" };
            resources.Controls.Add(new ListBox { Dock = DockStyle.Fill, DataSource = control.DataStorage?.Resources.Items.Select(r => r.Caption).ToList() });
            xtraTabControl.TabPages.Add(resources);
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            var close = new Button { Text = "Close", DialogResult = DialogResult.Cancel };
            var preview = new Button { Text = "Print Preview" };
            preview.Click += (s, e) =>
            {
                control.PrintStyles.Current = tabFormatControl.ApplyStyle();
                control.ShowPrintPreview();
            };
            buttons.Controls.AddRange(new Control[] { close, preview });
            Controls.Add(xtraTabControl);
            Controls.Add(buttons);
            CancelButton = close;
        }

        protected virtual void OnSelectionPrintStyleChanged(object sender, EventArgs e)
        {
        }
    }

    /// <summary>The format tab: the print style and the range to print.</summary>
    public class PageSetupFormatTabControl : UserControl
    {
        private readonly ComboBox styles = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Location = new Point(90, 8), Width = 200 };
        private readonly DateEdit edtStart = new DateEdit { Name = "edtStart", Location = new Point(90, 40) };
        private readonly DateEdit edtEnd = new DateEdit { Name = "edtEnd", Location = new Point(90, 72) };
#pragma warning disable IDE0044
        // Found by callers by name through reflection.
        private Button btnDefineNewStyles = new Button { Text = "Define Styles...", Location = new Point(90, 104), AutoSize = true, Enabled = false };
#pragma warning restore IDE0044

        internal PageSetupFormatTabControl(SchedulerControl control)
        {
            Controls.Add(new Label { Text = "Style", Location = new Point(8, 11), AutoSize = true });
            Controls.Add(new Label { Text = "Start", Location = new Point(8, 43), AutoSize = true });
            Controls.Add(new Label { Text = "End", Location = new Point(8, 75), AutoSize = true });
            // btnDefineNewStyles is added disabled and has no Click handler in this stub, so no
            // print styles can be defined from this tab, unlike the DevExpress form, whose Define
            // Styles button opens a dialog for defining them.
            Controls.AddRange(new Control[] { styles, edtStart, edtEnd, btnDefineNewStyles });
            styles.DisplayMember = nameof(SchedulerPrintStyle.DisplayName);
            styles.DataSource = control.PrintStyles.ToList();
            edtStart.DateTime = control.SelectedInterval.Start.Date;
            edtEnd.DateTime = control.SelectedInterval.Start.Date;
            styles.SelectedIndexChanged += (s, e) => StyleChanged?.Invoke(this, EventArgs.Empty);
        }

        internal event EventHandler StyleChanged;

        /// <summary>The chosen style with the chosen range.</summary>
        internal SchedulerPrintStyle ApplyStyle()
        {
            var style = styles.SelectedItem as SchedulerPrintStyle;
            if (style != null)
            {
                style.Start = edtStart.DateTime.Date;
                style.End = edtEnd.DateTime.Date < edtStart.DateTime.Date ? edtStart.DateTime.Date : edtEnd.DateTime.Date;
            }

            return style;
        }
    }
}
