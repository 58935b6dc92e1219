/*
 * Pairs compiled title and body templates; Title stays null without a view title.
 */
using Nortavex.HtmlRazorEngine;

namespace Nortavex.Previews.Previewer.Html.Razor
{
    class RazorTemplateInfo
    {
        public IRazorTemplate Title { get; set; }
        public IRazorTemplate Body { get; set; }
    }
}
