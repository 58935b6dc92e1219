/*
 * Abstract list view that adds columns and actions to a data view's query.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public abstract class ViewListInfo : ViewTypeDataInfo
    {
        public List<ViewColumnInfo> Columns { get; set; }

        public List<ActionInfo> Actions { get; set; }
    }
}
