// Stand-in for DevExpress.Export.Xl.XlDifferentialFormatting (no registry serves DevExpress): the
// formatting a conditional format applies; Fill is null when it sets no background.
namespace DevExpress.Export.Xl
{
    public class XlDifferentialFormatting
    {
        public XlFill Fill { get; set; }
    }
}
