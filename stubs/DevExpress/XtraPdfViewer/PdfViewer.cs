// Stand-in for DevExpress.XtraPdfViewer.PdfViewer (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraPdfViewer
{
    public class PdfViewer : System.Windows.Forms.Control
    {
    }
}
