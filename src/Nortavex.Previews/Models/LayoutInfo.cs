/*
 * Layout configuration made of layout types, previews, a read-tracking flag and an optional
 * height; LayoutTypeEnum is also the argument of IPreviewManager.OnLayout.
 */
using System.Collections.Generic;

namespace Nortavex.Previews.Models
{
    public class LayoutInfo
    {
        public List<LayoutTypeEnum> Types { get; set; }

        public List<PreviewInfo> Previews { get; set; }

        public bool IsTrackReads { get; set; }

        public int? Height { get; set; }
    }

    public enum LayoutTypeEnum
    {
        ExplorerPlus,
        ExplorerView,
        BrowseLayoutItem
    }
}
