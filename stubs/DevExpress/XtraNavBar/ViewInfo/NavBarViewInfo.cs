// Stand-in for DevExpress.XtraNavBar.ViewInfo (no registry serves DevExpress): the drawing
// information of a nav bar link and the registrators and painters that a view is chosen by. The
// stand-in nav bar draws its links itself, so a view only answers its callers.
using System.Drawing;
using DevExpress.Utils.Drawing;

namespace DevExpress.XtraNavBar.ViewInfo
{
    public class NavLinkInfoArgs : ObjectInfoArgs
    {
        public NavLinkInfoArgs(NavBarItemLink link, Graphics graphics, Rectangle bounds)
        {
            Link = link;
            Graphics = graphics;
            Bounds = bounds;
        }

        public NavBarItemLink Link { get; }
    }

    public class NavBarViewInfo
    {
        public NavBarViewInfo(NavBarControl navBar)
        {
            NavBar = navBar;
        }

        public NavBarControl NavBar { get; }
    }

    public class NavigationPaneViewInfo : NavBarViewInfo
    {
        public NavigationPaneViewInfo(NavBarControl navBar)
            : base(navBar)
        {
        }

        protected virtual NavigationPaneHeaderPainter CreateNavPaneHeaderPainter()
        {
            return new NavigationPaneHeaderPainter(this);
        }
    }

    public class SkinNavigationPaneViewInfo : NavigationPaneViewInfo
    {
        public SkinNavigationPaneViewInfo(NavBarControl navBar)
            : base(navBar)
        {
        }
    }

    public class NavigationPaneHeaderPainter
    {
        public NavigationPaneHeaderPainter(NavigationPaneViewInfo viewInfo)
        {
            ViewInfo = viewInfo;
        }

        public NavigationPaneViewInfo ViewInfo { get; }

        /// <summary>The smallest bounds the pane header may take: its caption's height.</summary>
        public virtual Rectangle CalcObjectMinBounds(ObjectInfoArgs e)
        {
            return new Rectangle(0, 0, 0, ViewInfo.NavBar.Font.Height + 8);
        }
    }

    public class SkinNavigationPaneHeaderPainter : NavigationPaneHeaderPainter
    {
        public SkinNavigationPaneHeaderPainter(NavigationPaneViewInfo viewInfo)
            : base(viewInfo)
        {
        }
    }

    public class BaseViewInfoRegistrator
    {
        public virtual string ViewName => "Default";

        public virtual NavBarViewInfo CreateViewInfo(NavBarControl navBar)
        {
            return new NavBarViewInfo(navBar);
        }
    }

    public class SkinNavigationPaneViewInfoRegistrator : BaseViewInfoRegistrator
    {
        public override string ViewName => "SkinNavigationPane";

        public override NavBarViewInfo CreateViewInfo(NavBarControl navBar)
        {
            return new SkinNavigationPaneViewInfo(navBar);
        }
    }
}
