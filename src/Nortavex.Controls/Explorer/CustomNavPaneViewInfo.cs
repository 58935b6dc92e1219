/*
 * Plugs into the NavBarControl a navigation pane view whose header has no minimum size. The
 * registrator publishes this view under the name "CustomNavPaneViewInfo" and builds
 * CustomNavPaneViewInfo, which hands header painting to CustomNavPaneHeaderPainter.
 */
using DevExpress.XtraNavBar;
using DevExpress.XtraNavBar.ViewInfo;
using DevExpress.Utils.Drawing;
using System.Drawing;

namespace Nortavex.Controls.Explorer
{
    internal class CustomNavPaneViewInfo : SkinNavigationPaneViewInfo
    {
        public CustomNavPaneViewInfo(NavBarControl navBar) : base(navBar)
        {
        }

        protected override NavigationPaneHeaderPainter CreateNavPaneHeaderPainter()
        {
            return new CustomNavPaneHeaderPainter(this);
        }
    }

    internal class CustomNavPaneHeaderPainter : SkinNavigationPaneHeaderPainter
    {
        public CustomNavPaneHeaderPainter(NavigationPaneViewInfo npvi) : base(npvi)
        {
        }

        public override Rectangle CalcObjectMinBounds(ObjectInfoArgs e)
        {
            // An empty rectangle reports a zero minimum size, so layout is free to shrink the pane
            // header rather than reserving the skin's header size.
            return Rectangle.Empty;
        }
    }

    internal class CustomNavPaneViewInfoRegistrator : DevExpress.XtraNavBar.ViewInfo.SkinNavigationPaneViewInfoRegistrator
    {
        public override string ViewName
        {
            get
            {
                return "CustomNavPaneViewInfo";
            }
        }

        public override NavBarViewInfo CreateViewInfo(NavBarControl navBar)
        {
            return new CustomNavPaneViewInfo(navBar);
        }
    }
}
