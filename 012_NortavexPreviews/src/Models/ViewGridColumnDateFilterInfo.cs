using System;
using Nortavex.Controls.ListOfItems.Grid;

namespace Nortavex.Previews.Models
{
    public class ViewGridColumnDateFilterInfo : ViewGridColumnFilterInfo
    {
        public bool WithTime { get; set; }

        public string FilterFormCaption { get; set; }

        public DateFilterOptions Options { get; set; }

        public ViewGridColumnDateFilterInfo()
        {
            // By default the filter offers range, start and finish choices; XML can override this.
            this.Options = DateFilterOptions.Range | DateFilterOptions.Start | DateFilterOptions.Finish;
        }
    }
}
