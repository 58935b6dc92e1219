/*
 * Read-only title text and height, implemented by both HTML title classes.
 */
namespace Nortavex.Previews.Models
{
    public interface IViewHtmlTitleInfo
    {
        string Text { get; }

        int Height { get; }
    }
}
