// Stand-in for DevExpress.XtraBars.Ribbon.ViewInfo (no registry serves DevExpress): the layout
// information of a ribbon, its quick access toolbar and page groups. The stand-in ribbon shows
// every group at full size and asks no layout calculator.
using System.Collections.Generic;

namespace DevExpress.XtraBars.Ribbon.ViewInfo
{
    public class RibbonViewInfo
    {
        public RibbonViewInfo(RibbonControl ribbon)
        {
            Ribbon = ribbon;
        }

        public RibbonControl Ribbon { get; }

        protected virtual RibbonQuickAccessToolbarViewInfo CreateToolbarInfo()
        {
            return new RibbonQuickAccessToolbarViewInfo(Ribbon.Toolbar);
        }

        protected virtual RibbonPageGroupLayoutCalculator CreateGroupLayoutCalculator(RibbonPageGroupViewInfo pageInfo)
        {
            return new RibbonPageGroupComplexLayoutCalculator(pageInfo);
        }
    }

    public interface IRibbonGroupInfo
    {
        RibbonViewInfo ViewInfo { get; }

        List<RibbonItemViewInfo> Items { get; }
    }

    public class RibbonPageGroupViewInfo : IRibbonGroupInfo
    {
        public RibbonPageGroupViewInfo(RibbonViewInfo viewInfo, RibbonPageGroup pageGroup)
        {
            ViewInfo = viewInfo;
            PageGroup = pageGroup;
            for (var i = 0; i < pageGroup.ItemLinks.Count; i++)
            {
                Items.Add(new RibbonItemViewInfo(pageGroup.ItemLinks[i]));
            }
        }

        public RibbonViewInfo ViewInfo { get; }

        public RibbonPageGroup PageGroup { get; }

        public List<RibbonItemViewInfo> Items { get; } = new List<RibbonItemViewInfo>();
    }

    public class RibbonItemViewInfo
    {
        public RibbonItemViewInfo(BarItemLink link)
        {
            Link = link;
        }

        public BarItemLink Link { get; }

        public RibbonItemStyles AllowedStyles { get; set; } = RibbonItemStyles.Default;

        /// <summary>The link this view info shows.</summary>
        public BarItemLink Item => Link;

        /// <summary>The view info of the bar the link stands in.</summary>
        public RibbonItemOwnerViewInfo ViewInfo { get; set; }
    }

    /// <summary>Where the mouse is over a bar of links.</summary>
    public class RibbonItemOwnerViewInfo
    {
        public RibbonItemOwnerViewInfo(System.Drawing.Point hitPoint)
        {
            HotObject = new RibbonHitInfo(hitPoint);
        }

        public RibbonHitInfo HotObject { get; }
    }

    public class RibbonHitInfo
    {
        public RibbonHitInfo(System.Drawing.Point hitPoint)
        {
            HitPoint = hitPoint;
        }

        /// <summary>The mouse position in the link (empty when the mouse is not over it).</summary>
        public System.Drawing.Point HitPoint { get; }
    }

    public class RibbonQuickAccessToolbarViewInfo
    {
        public RibbonQuickAccessToolbarViewInfo(RibbonQuickAccessToolbar toolbar)
        {
            Toolbar = toolbar;
        }

        public RibbonQuickAccessToolbar Toolbar { get; }

        public List<RibbonItemViewInfo> Items { get; } = new List<RibbonItemViewInfo>();

        protected virtual void CreateItemsViewInfo()
        {
            for (var i = 0; i < Toolbar.ItemLinks.Count; i++)
            {
                Items.Add(new RibbonItemViewInfo(Toolbar.ItemLinks[i]) { AllowedStyles = RibbonItemStyles.SmallWithoutText });
            }
        }
    }

    public abstract class RibbonPageGroupLayoutCalculator
    {
        protected RibbonPageGroupLayoutCalculator(IRibbonGroupInfo groupInfo)
        {
            GroupInfo = groupInfo;
        }

        public IRibbonGroupInfo GroupInfo { get; }

        public RibbonViewInfo ViewInfo => GroupInfo.ViewInfo;

        /// <summary>How many steps the group was reduced; the stand-in keeps groups at full size.</summary>
        protected virtual int Reduce()
        {
            return 0;
        }
    }

    public class RibbonPageGroupComplexLayoutCalculator : RibbonPageGroupLayoutCalculator
    {
        public RibbonPageGroupComplexLayoutCalculator(IRibbonGroupInfo groupInfo)
            : base(groupInfo)
        {
        }
    }
}
