/*
 * HTML title with text and height, whose content comes from an async function that only the
 * constructor sets.
 */
using System;
using System.Threading.Tasks;
namespace Nortavex.Previews.Models
{
    public class ViewCustomHtmlTitleInfo : IViewHtmlTitleInfo
    {
        public ViewCustomHtmlTitleInfo(Func<Task<string>> getBodyFunc)
        {
            this.GetBodyFunc = getBodyFunc;
        }

        public Func<Task<string>> GetBodyFunc { get; }

        public string Text { get; set; }

        public int Height { get; set; }
    }
}
