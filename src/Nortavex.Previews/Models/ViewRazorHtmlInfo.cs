/*
 * Razor HTML view that keeps its body as a string next to the inherited query and linked data; the
 * explicit interface Title returns the concrete ViewRazorHtmlTitleInfo.
 */
namespace Nortavex.Previews.Models
{
    public class ViewRazorHtmlInfo : ViewTypeDataLinksInfo, IViewHtmlInfo
    {
        public ViewRazorHtmlTitleInfo Title { get; set; }

        IViewHtmlTitleInfo IViewHtmlInfo.Title { get { return this.Title; } }

        public string Body { get; set; }

        /// <summary>
        /// The print preview cached action name.
        /// </summary>
        public string PrintPreviewActionName { get; set; }
    }
}
