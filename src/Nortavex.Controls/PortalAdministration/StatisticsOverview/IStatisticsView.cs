/*
 * Navigation item view initialized with statistics view info.
 */
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
    public interface IStatisticsView : INavigationItemView
    {
        void Init(StatisticsViewInfo info);
    }
}
