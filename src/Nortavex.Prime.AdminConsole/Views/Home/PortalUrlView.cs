/*
 * A modal dialog for editing the portal URL held in a PortalUrlModel. Init binds a text box to the
 * model's Value property, so WinForms binding rather than explicit code writes the edited text
 * into the model. A single Apply button under the text box closes the form with DialogResult.OK.
 * ShowDialog returns nothing, so the edited URL is available only through the model object passed
 * to Init.
 */
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System.Drawing;
using System.Windows.Forms;
using Nortavex.Prime.AdminConsole.Models;
using Nortavex.Prime.AdminConsole.Properties;

namespace Nortavex.Prime.AdminConsole.Views.Home
{
    /// <inheritdoc cref="IPortalUrlView" />
    internal class PortalUrlView : BaseView<PortalUrlModel>, IPortalUrlView
    {
        public override void Init(PortalUrlModel model)
        {
            base.Init(model);
            Text = Resources.PortalUrlText;
            // The maximum size caps the width at 800 and the height at 120, so the form can be
            // widened but never made taller than its single-line content.
            MaximumSize = new Size(800, 120);
            Width = 600;
            Height = 120;
            var layout = FormHelper.AddLayout(this);
            var textItem = layout.AddItem("Url");
            textItem.TextVisible = false;
            textItem.Control = new TextEdit();
            // With the default update mode, this binding writes the typed text into the model's
            // Value when the editor validates.
            textItem.Control.DataBindings.Add("EditValue", model, "Value");
            var groupBottom = layout.AddGroup(textItem, InsertType.Bottom);
            groupBottom.LayoutMode = LayoutMode.Table;
            groupBottom.OptionsTableLayoutGroup.RemoveRowAt(groupBottom.OptionsTableLayoutGroup.RowCount - 1, false);
            var firstColumn = groupBottom.OptionsTableLayoutGroup.ColumnDefinitions[1];
            firstColumn.SizeType = SizeType.Absolute;
            firstColumn.Width = 100;
            groupBottom.GroupBordersVisible = false;
            var applyButton = new SimpleButton();
            applyButton.DialogResult = DialogResult.OK;
            applyButton.Text = Resources.ApplyText;
            applyButton.ImageOptions.Image = Resources.EditURL;
            var applyItem = groupBottom.AddItem();
            applyItem.Control = applyButton;
            applyItem.TextVisible = false;
            applyItem.OptionsTableLayoutItem.ColumnIndex = 1;
            applyItem.OptionsTableLayoutItem.RowIndex = 0;
        }

        void IPortalUrlView.ShowDialog()
        {
            base.ShowDialog();
        }
    }
}
