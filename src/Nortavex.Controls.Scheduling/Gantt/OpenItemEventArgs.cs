/*
 * Item data passed to OpenItem when a bar is double-clicked; it adds nothing to its base.
 */
namespace Nortavex.Controls.Gantt {
    public class OpenItemEventArgs : BaseItemEventArgs{

    }
}
