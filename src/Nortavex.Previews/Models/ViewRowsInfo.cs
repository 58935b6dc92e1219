/*
 * Abstract row view that adds format rules; grid and tree views derive from it.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public abstract class ViewRowsInfo : ViewListInfo
    {
        public List<FormatRuleInfo> FormatRules { get; set; }
    }
}
