// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItem (no registry serves DevExpress):
// an editor's settings, kept apart from the editor control; in a grid column it formats the
// column's values.
using DevExpress.LookAndFeel;
using DevExpress.Utils;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem
    {
        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public string Name { get; set; }

        /// <summary>The text a cell using this item shows for the value.</summary>
        public virtual string GetDisplayText(FormatInfo format, object editValue)
        {
            return format == null ? editValue?.ToString() ?? string.Empty : format.GetDisplayText(editValue);
        }
    }
}
