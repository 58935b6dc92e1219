/*
 * Navigation item view initialized with current activities view info.
 */
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
    public interface ICurrentActivitiesView : INavigationItemView
    {
        void Init(CurrentActivitiesViewInfo info);
    }
}
