/*
 * Header texts for the user, date, type and count columns, alongside the inherited group name.
 */
namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class SessionsCaption : CaptionBase
	{
		public string UserColumnCaption { get; set; }
		public string DateColumnCaption { get; set; }
		public string TypeColumnCaption { get; set; }
		public string CountColumnCaption { get; set; }
	}
}
