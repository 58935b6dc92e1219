/*
 * HTML view whose body comes from an async function that is given to the constructor and cannot be
 * replaced later. The public Title is the concrete ViewCustomHtmlTitleInfo, and the explicit
 * interface member returns it as IViewHtmlTitleInfo.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.Previews.Models
{
    public class ViewCustomHtmlInfo : ViewTypeBaseInfo, IViewHtmlInfo
    {
        public ViewCustomHtmlInfo(Func<Task<string>> getBodyFunc)
        {
            this.GetBodyFunc = getBodyFunc;
        }

        public Func<Task<string>> GetBodyFunc { get; }

        public ViewCustomHtmlTitleInfo Title { get; set; }

        IViewHtmlTitleInfo IViewHtmlInfo.Title { get { return this.Title; } }

        /// <summary>
        /// The print preview cached action name.
        /// </summary>
        public string PrintPreviewActionName { get; set; }
    }
}
