/*
 * Declares an enabled group command keyed InsertActivitiesGroup, with the activity caption and
 * icon.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateActivitesGroup : CommandGroup
	{
		public CreateActivitesGroup()
			: base( "InsertActivitiesGroup", "CreateActivity", "clbactivities" )
		{
		}
	}
}
