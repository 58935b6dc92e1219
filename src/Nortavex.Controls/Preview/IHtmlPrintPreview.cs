/*
 * Shows a print preview for the given file name.
 */
namespace Nortavex.Controls.Preview
{
    public interface IHtmlPrintPreview
    {
        void Show(string filename);
    }
}
