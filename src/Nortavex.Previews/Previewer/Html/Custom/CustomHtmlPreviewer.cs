/*
 * Builds the title and body HTML for a custom HTML preview by awaiting the view's body functions
 * and running each result through CheckImages, labelled with the preview name plus ".Body" or
 * ".Title".
 */
using System;
using System.Threading.Tasks;
using Nortavex.Controls;
using Nortavex.Diagnostics;
using Nortavex.Previews.Models;

namespace Nortavex.Previews.Previewer.Html.Custom
{
    class CustomHtmlPreviewer : HtmlPreviewerBase<ViewCustomHtmlInfo>
    {
        protected async override Task<TitleContenHtmlViewerModel> GetModel()
        {
            string titleBody;
            string body = await ViewType.GetBodyFunc();
            body = CheckImages(body, Preview.Name + ".Body");

            // Without a configured Title, the title content is an empty string.
            if (ViewType.Title == null)
            {
                titleBody = string.Empty;
            }
            else
            {
                string title = await ViewType.Title.GetBodyFunc();
                titleBody = CheckImages(title, Preview.Name + ".Title");
            }

            return new TitleContenHtmlViewerModel { TitleContent = titleBody, BodyContent = body };
        }
    }
}
