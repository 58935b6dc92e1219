/*
 * A modal dialog where the user enters item GUIDs, one per line, in a multi-line memo; ShowDialog
 * returns the memo's lines after the form closes. Init builds the whole layout in code: the memo
 * fills the top, and a borderless table group below holds Apply and Cancel buttons, which close
 * the form through their DialogResult values. Init must run before ShowDialog, because ShowDialog
 * reads the memo field that Init assigns.
 */
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Nortavex.Prime.AdminConsole.Views.Home
{
    /// <inheritdoc cref="IItemGuidsView" />
    internal class ItemGuidsView : BaseView<object>, IItemGuidsView
    {
        private MemoEdit itemGuidsControl;

        public override void Init(object model)
        {
            base.Init(model);
            Text = "Edit items guids for export...";
            Width = 600;
            Height = 400;
            var layout = FormHelper.AddLayout(this);
            LayoutControlItem textItem = layout.AddItem("Guids");
            textItem.Control = itemGuidsControl = new MemoEdit();
            textItem.TextVisible = false;
            LayoutControlGroup groupBottom = layout.AddGroup(textItem, InsertType.Bottom);
            groupBottom.LayoutMode = LayoutMode.Table;
            // Removes the group's last table row; the buttons are then placed in row 0, which is
            // fixed at 40 pixels below.
            groupBottom.OptionsTableLayoutGroup.RemoveRowAt(groupBottom.OptionsTableLayoutGroup.RowCount - 1, false);
            RowDefinition firstRowDefintion = groupBottom.OptionsTableLayoutGroup.RowDefinitions[0];
            firstRowDefintion.SizeType = SizeType.Absolute;
            firstRowDefintion.Height = 40;
            // Columns 1 and 2 are each fixed at 100 pixels to hold Apply and Cancel, while column
            // 0 keeps its default sizing.
            ColumnDefinition firstColumn = groupBottom.OptionsTableLayoutGroup.ColumnDefinitions[1];
            firstColumn.SizeType = SizeType.Absolute;
            firstColumn.Width = 100;
            ColumnDefinition columnDefinition = groupBottom.OptionsTableLayoutGroup.AddColumn();
            columnDefinition.SizeType = SizeType.Absolute;
            columnDefinition.Width = 100;
            groupBottom.GroupBordersVisible = false;
            SimpleButton applyButton = new SimpleButton();
            applyButton.DialogResult = DialogResult.OK;
            applyButton.Text = "Apply";
            applyButton.ImageOptions.ImageUri = (DxImageUri)"Apply";
            LayoutControlItem applyItem = groupBottom.AddItem();
            applyItem.Control = applyButton;
            applyItem.TextVisible = false;
            applyItem.OptionsTableLayoutItem.ColumnIndex = 1;
            applyItem.OptionsTableLayoutItem.RowIndex = 0;
            SimpleButton cancelButton = new SimpleButton();
            cancelButton.DialogResult = DialogResult.Cancel;
            cancelButton.Text = "Cancel";
            cancelButton.ImageOptions.ImageUri = (DxImageUri)"Cancel";
            LayoutControlItem cancelItem = groupBottom.AddItem();
            cancelItem.Control = cancelButton;
            cancelItem.TextVisible = false;
            cancelItem.OptionsTableLayoutItem.ColumnIndex = 2;
            cancelItem.OptionsTableLayoutItem.RowIndex = 0;
        }

        /// <summary>
        /// Blocks until a button closes the form, then calls Validate so the memo commits any
        /// pending edit before its Lines are read.
        /// </summary>
        ICollection<string> IItemGuidsView.ShowDialog()
        {
            base.ShowDialog();
            Validate();
            return itemGuidsControl.Lines;
        }
    }
}
