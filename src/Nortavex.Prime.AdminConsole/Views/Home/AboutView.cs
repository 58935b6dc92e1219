using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using Nortavex.Prime.AdminConsole.Models;
using DevExpress.XtraLayout.Utils;

namespace Nortavex.Prime.AdminConsole.Views.Home
{
    class AboutView : BaseView<AboutModel>, IAboutView
    {
        public override void Init(AboutModel model)
        {
            base.Init(model);
            MaximizeBox = false;
            MinimizeBox = false;
            this.Text = Properties.Resources.AboutText;
            Width = 400;
            Height = 180;
            // Height is capped at the initial 180 and width at 600, so the dialog can widen but
            // not grow taller.
            this.MaximumSize = new System.Drawing.Size(600, 180);
            StartPosition = FormStartPosition.CenterParent;
            var layout=this.AddLayout();
            var group = layout.AddGroup("Info");
            group.TextVisible = false;
            var versionEdit = new TextEdit();
            versionEdit.DataBindings.Add("EditValue", this.Model, nameof(AboutModel.Version));
            versionEdit.ReadOnly = true;
            var versionItem=group.AddItem(Properties.Resources.VersionText + ":", versionEdit);
            var copyrightEdit = new TextEdit();
            copyrightEdit.DataBindings.Add("EditValue", this.Model, nameof(AboutModel.Copyright));
            copyrightEdit.ReadOnly = true;
            var copyrightItem = group.AddItem(Properties.Resources.CopyrightText + ":", copyrightEdit, versionItem, DevExpress.XtraLayout.Utils.InsertType.Bottom);
            var builtEdit = new TextEdit();
            builtEdit.DataBindings.Add("EditValue", this.Model, nameof(AboutModel.Built));
            builtEdit.ReadOnly = true;
            group.AddItem(Properties.Resources.BuiltText + ":", builtEdit, copyrightItem, DevExpress.XtraLayout.Utils.InsertType.Bottom);
            var group1 = layout.AddGroup(group,DevExpress.XtraLayout.Utils.InsertType.Bottom);
            group1.LayoutMode = LayoutMode.Table;
            // The code below indexes row 0 and column 1, so the table must keep at least one row
            // and two columns after this removal.
            group1.OptionsTableLayoutGroup.RemoveRowAt(group1.OptionsTableLayoutGroup.RowCount - 1, false);
            var columnDefinition1 = group1.OptionsTableLayoutGroup.ColumnDefinitions[1];
            // An absolute width keeps the button's column at 100 while the other column takes the
            // remaining space.
            columnDefinition1.SizeType = SizeType.Absolute;
            columnDefinition1.Width = 100.0;

            var rowDefinition1 = group1.OptionsTableLayoutGroup.RowDefinitions[0];
            rowDefinition1.SizeType = SizeType.Absolute;
            rowDefinition1.Height = 30.0;

            group1.GroupBordersVisible = false;
            var okButton = new SimpleButton()
            {
                DialogResult = DialogResult.OK,
                Text=Properties.Resources.OKText
            };
            var okContent = group1.AddItem();
            okContent.Control = okButton;
            okContent.TextVisible = false;
            // Places the button in the fixed-width column of the single sized row.
            okContent.OptionsTableLayoutItem.ColumnIndex = 1;
            okContent.OptionsTableLayoutItem.RowIndex = 0;
        }

        /// <summary>
        /// This explicit interface member forwards to Form.ShowDialog, so callers get a modal
        /// dialog.
        /// </summary>
        void IAboutView.ShowDialog() => this.ShowDialog();
    }
}
