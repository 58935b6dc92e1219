// Stand-in for DevExpress.Export.Xl.XlFill (no registry serves DevExpress): the background fill of
// a conditional format.
using System.Drawing;

namespace DevExpress.Export.Xl
{
    public class XlFill
    {
        public Color BackColor { get; set; }
    }
}
