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
            // By default the filter offers the interval (its start and finish dates); XML can
            // override this.
            this.Options = DateFilterOptions.Interval;
        }
    }
}
