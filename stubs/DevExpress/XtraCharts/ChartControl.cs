// Stand-in for DevExpress.XtraCharts.ChartControl (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraCharts
{
    public class ChartControl : System.Windows.Forms.Control
    {
    }
}
