// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit (no registry serves
// DevExpress): a drop-down list of the rows of DataSource; the editor's value is a row's
// ValueMember field and shows as its DisplayMember field.
using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemLookUpEdit : RepositoryItemButtonEdit
    {
        public event CustomDisplayTextEventHandler CustomDisplayText;

        public object DataSource { get; set; }

        public string DisplayMember { get; set; } = string.Empty;

        public string ValueMember { get; set; } = string.Empty;

        public LookUpColumnInfoCollection Columns { get; } = new LookUpColumnInfoCollection();

        public bool ShowHeader { get; set; } = true;

        public bool ShowFooter { get; set; } = true;

        public bool UseDropDownRowsAsMaxCount { get; set; }

        public bool ImmediatePopup { get; set; }

        /// <summary>Sizes the drop-down columns to their contents (the stand-in's list sizes itself).</summary>
        public void BestFit()
        {
        }

        /// <summary>The row of DataSource whose ValueMember field equals the value, or null.</summary>
        private object GetDataSourceRowByKeyValue(object keyValue)
        {
            return Rows().FirstOrDefault(r => Equals(Field(r, ValueMember), keyValue) || (keyValue != null && Equals(Convert.ToString(Field(r, ValueMember)), Convert.ToString(keyValue))));
        }

        private object GetDisplayValueByKeyValue(object keyValue)
        {
            var row = GetDataSourceRowByKeyValue(keyValue);
            return row == null ? null : Field(row, DisplayMember);
        }

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            var display = GetDisplayValueByKeyValue(editValue);
            var text = display == null ? base.GetDisplayText(format, editValue) : Convert.ToString(display);
            var args = new CustomDisplayTextEventArgs(editValue, text);
            CustomDisplayText?.Invoke(this, args);
            return args.DisplayText;
        }

        private System.Collections.Generic.IEnumerable<object> Rows()
        {
            var list = ListBindingHelper.GetList(DataSource) as IEnumerable;
            return list == null ? Enumerable.Empty<object>() : list.Cast<object>();
        }

        private static object Field(object row, string member)
        {
            if (string.IsNullOrEmpty(member))
            {
                return row;
            }

            var property = TypeDescriptor.GetProperties(row).Find(member, true);
            return property?.GetValue(row);
        }
    }
}
