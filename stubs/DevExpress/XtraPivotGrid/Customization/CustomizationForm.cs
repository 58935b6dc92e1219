// Stand-in for DevExpress.XtraPivotGrid.Customization.CustomizationForm (no registry serves DevExpress): the field list window; its list comes from
// CreateCustomizationListBox when the window loads.
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors.Customization;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class CustomizationForm : Form
    {
        public CustomizationForm(PivotGridViewInfoData data, CustomizationFormStyle style)
        {
            Data = data;
            Style = style;
            Text = "Field List";
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            ShowInTaskbar = false;
        }

        public PivotGridViewInfoData Data { get; }

        public CustomizationFormStyle Style { get; }

        public CustomizationListBoxBase ListBox { get; private set; }

        /// <summary>Builds the list; runs once, when the window loads.</summary>
        public void Populate()
        {
            if (ListBox != null)
            {
                return;
            }

            ListBox = CreateCustomizationListBox();
            ListBox.Dock = DockStyle.Fill;
            Controls.Add(ListBox);
        }

        protected override void OnLoad(EventArgs e)
        {
            Populate();
            base.OnLoad(e);
        }

        protected virtual CustomizationListBoxBase CreateCustomizationListBox()
        {
            return new PivotCustomizationTreeBox(this);
        }
    }
}
