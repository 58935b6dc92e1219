/*
 * Header texts for the user, start, last-active and computer-name columns, alongside the inherited
 * group name.
 */
namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CurrentSessionsCaption : CaptionBase
	{
		public string UserColumnCaption { get; set; }
		public string StartColumnCaption { get; set; }
		public string LastActiveColumnCaption { get; set; }
		public string ComputerNameColumnCaption { get; set; }
	}
}
