/*
 * Chart view made of chart items plus the query inherited from ViewTypeDataInfo.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public class ViewChartInfo : ViewTypeDataInfo
    {
        public List<ViewChartItemInfo> Items { get; set; }
    }
}
