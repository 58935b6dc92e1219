/*
 * Groups one employee's calendar items and names their export file from the employee's cached
 * first and last name.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class PersonnelCalendarItems : PortalCalendarItems
	{
		public PersonnelCalendarItems(long personnelId, string filePathTemplate)
			:base(filePathTemplate)
		{
			PersonnelId = personnelId;
		}

		public long PersonnelId { get; private set; }

		public override string FilePath
		{
			get 
			{
				// Names are read on every get. First name A and last name B give A_B, which is
				// passed to GetFilePath along with "Personnel".
				var firstName = Portal.Cache.GetCachedValue(PersonnelId, "Personnel_Firstname");
				var lastName = Portal.Cache.GetCachedValue(PersonnelId, "Personnel_Lastname");

				return GetFilePath("Personnel", string.Join("_", new[] { firstName, lastName }));
			}
		}
	}
}
