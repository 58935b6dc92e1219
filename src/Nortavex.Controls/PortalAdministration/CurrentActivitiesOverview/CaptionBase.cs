/*
 * Base for the caption sets, giving each the group name it carries.
 */
namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CaptionBase
	{
		public string GroupName { get; set; }
	}
}
