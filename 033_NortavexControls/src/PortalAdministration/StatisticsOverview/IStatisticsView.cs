using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer;
using Nortavex.PortalAdministration;

namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
    /// <summary>
    /// Navigation item view for the statistics overview.
    /// </summary>
    public interface IStatisticsView : INavigationItemView
    {
        void Init(StatisticsViewInfo info);
    }
}
