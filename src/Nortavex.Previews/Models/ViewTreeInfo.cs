/*
 * Row view that names a key field and a parent field.
 */
namespace Nortavex.Previews.Models
{

    public class ViewTreeInfo : ViewRowsInfo
    {
        public string KeyFieldName { get; set; }

        public string ParentFieldName { get; set; }
    }
}
