/*
 * Abstract data view that adds a list of named SQL texts.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public abstract class ViewTypeDataLinksInfo : ViewTypeDataInfo
    {
        public List<PreviewDataInfo> PreviewDatas { get; set; }
    }
}
