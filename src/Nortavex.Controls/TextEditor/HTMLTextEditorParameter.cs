/*
 * Update parameter carrying a single flag that says whether HTML export is inline.
 */
namespace Nortavex.Controls.TextEditor
{
    public class HTMLTextEditorParameter : IUpdateParameter
    {
        public HTMLTextEditorParameter(bool exportInline)
        {
            ExportInline = exportInline;
        }

        public bool ExportInline { get; set; }
    }
}
