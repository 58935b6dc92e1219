// Stand-in for DevExpress.XtraBars.Ribbon.RibbonCustomizationForm (no registry serves
// DevExpress): the dialog that customizes a ribbon: its customization area and OK/Cancel
// buttons; a derived form fills the area in InitDialogBase. OK applies the layout to the ribbon.
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonCustomizationForm : XtraForm
    {
        public RibbonCustomizationForm(RibbonControl ribbon)
        {
            RibbonControl = ribbon;
            Text = "Customize the Ribbon";
            Width = 480;
            Height = 520;
            StartPosition = FormStartPosition.CenterParent;
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ResetRibbonDropDownButton = new Button { Text = "Reset" };
            ResetRibbonDropDownButton.Click += (s, e) => ribbon?.RestoreDefaultLayout();
            buttons.Controls.AddRange(new Control[] { cancel, ok, ResetRibbonDropDownButton });
            RibbonCustomizationControl = new Panel { Dock = DockStyle.Fill };
            Controls.Add(RibbonCustomizationControl);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        public RibbonControl RibbonControl { get; }

        public Control RibbonCustomizationControl { get; }

        public Control ResetRibbonDropDownButton { get; }

        protected override void OnLoad(EventArgs e)
        {
            InitDialogBase();
            base.OnLoad(e);
        }

        protected virtual void InitDialogBase()
        {
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (DialogResult == DialogResult.OK)
            {
                // The model passed is always empty, so with the ribbon's own empty
                // ApplyCustomizationSettings, OK only shows the pages again; the DevExpress form
                // applies the changes made in it.
                RibbonControl?.ApplyCustomization(new RibbonCustomizationModel());
            }

            base.OnFormClosed(e);
        }
    }

    public delegate void CustomizationFormShowingEventHandler(object sender, CustomizationFormShowingEventArgs e);

    public class CustomizationFormShowingEventArgs : EventArgs
    {
        public CustomizationFormShowingEventArgs(RibbonCustomizationForm customizationForm)
        {
            CustomizationForm = customizationForm;
        }

        /// <summary>The form to show; a handler may put its own.</summary>
        public RibbonCustomizationForm CustomizationForm { get; set; }
    }
}
