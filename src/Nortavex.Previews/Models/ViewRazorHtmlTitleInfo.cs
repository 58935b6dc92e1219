/*
 * Razor title with text, height and a body string of its own.
 */
namespace Nortavex.Previews.Models
{
    public class ViewRazorHtmlTitleInfo : IViewHtmlTitleInfo
    {
        public string Text { get; set; }

        public int Height { get; set; }

        public string Body { get; set; }
    }
}
