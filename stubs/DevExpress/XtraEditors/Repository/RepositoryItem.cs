// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItem (no registry serves DevExpress):
// an editor's settings, kept apart from the editor control; in a grid column it formats the
// column's values.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem : IDisposable
    {
        private int updateCount;

        public event CancelEventHandler Validating;
        public event EventHandler EditValueChanged;
        /// <summary>
        /// Nothing in this stub raises this event, unlike DevExpress, where editors raise it before
        /// a new value is accepted.
        /// </summary>
        public event ChangingEventHandler EditValueChanging;

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public string Name { get; set; }

        public bool ReadOnly { get; set; }

        public bool AllowFocused { get; set; } = true;

        public bool AutoHeight { get; set; } = true;

        public bool UseReadOnlyAppearance { get; set; } = true;

        public string NullText { get; set; } = string.Empty;

        public BorderStyles BorderStyle { get; set; }

        public ContextMenu ContextMenu { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public AppearanceObject AppearanceReadOnly { get; } = new AppearanceObject();

        public AppearanceObject AppearanceFocused { get; } = new AppearanceObject();

        public void BeginUpdate()
        {
            updateCount++;
        }

        public void EndUpdate()
        {
            if (updateCount > 0 && --updateCount == 0)
            {
                OnPropertiesChanged();
            }
        }

        /// <summary>The text a cell using this item shows for the value.</summary>
        public virtual string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue == null || editValue == DBNull.Value)
            {
                return NullText ?? string.Empty;
            }

            return format == null ? editValue.ToString() : format.GetDisplayText(editValue);
        }

        /// <summary>
        /// Empty here, so closing the last update batch changes no editor; DevExpress raises
        /// PropertiesChanged and refreshes the editors that use the item.
        /// </summary>
        protected virtual void OnPropertiesChanged()
        {
        }

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        internal void RaiseValidating(object sender, CancelEventArgs e)
        {
            Validating?.Invoke(sender, e);
        }

        internal void RaiseEditValueChanged(object sender)
        {
            EditValueChanged?.Invoke(sender, EventArgs.Empty);
        }
    }
}
