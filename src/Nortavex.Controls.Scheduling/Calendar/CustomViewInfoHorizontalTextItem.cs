/*
 * Subclasses the scheduler's horizontal text view-info item without adding or overriding any
 * member.
 */
using DevExpress.XtraPrinting;
using DevExpress.XtraScheduler.Drawing;

namespace Nortavex.Controls.Calendar
{
    class CustomViewInfoHorizontalTextItem : ViewInfoHorizontalTextItem {}
}
