/*
 * Column header texts for a checked-out documents grid, plus the group name inherited from
 * CaptionBase.
 */
namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CheckedOutDocumentsCaption : CaptionBase
	{
		public string DocumentNameColumnCaption { get; set; }
		public string LockedByColumnCaption { get; set; }
		public string LockedSinceColumnCaption { get; set; }
		public string LockedOnColumnCaption { get; set; }
	}
}
