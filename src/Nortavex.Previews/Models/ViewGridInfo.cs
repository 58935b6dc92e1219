/*
 * Grid view with a row key field, nullable grouping and multi-selection flags, menu actions,
 * sortable fields and column filters, which serialize through the XmlInclude list on the filter
 * base.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public class ViewGridInfo : ViewRowsInfo
    {
        public string RowKeyFieldName { get; set; }

        public bool? IsGroupingDisabled { get; set; }

        public bool? IsMultiSelection { get; set; }

        public MenuActionsInfo MenuActions { get; set; }

        public List<ViewGridColumnFilterInfo> Filters { get; set; }

        public List<string> SortableFieldNames { get; set; }
    }
}
