/*
 * Holds a view id together with its caption and its parent's caption.
 */
namespace Nortavex.Controls.Explorer
{
    public class SearchItem
    {
        public long ViewId { get; set; }
        public string Caption { get; set; }
        public string ParentCaption { get; set; }
    }
}
