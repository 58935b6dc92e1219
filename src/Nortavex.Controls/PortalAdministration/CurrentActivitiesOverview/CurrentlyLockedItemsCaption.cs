/*
 * Header texts for the record, user, date and computer-name columns, alongside the inherited group
 * name.
 */
namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CurrentlyLockedItemsCaption : CaptionBase
	{
		public string RecordColumnCaption { get; set; }
		public string UserColumnCaption { get; set; }
		public string DateColumnCaption { get; set; }
		public string ComputerNameColumnCaption { get; set; }
	}
}
