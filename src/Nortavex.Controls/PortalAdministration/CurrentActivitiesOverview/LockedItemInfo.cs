/*
 * Data row for one locked item. It carries two numeric ids, the lock holder's name and id, the
 * lock date, the computer, an instance guid, a session guid and an icon.
 */
using System;
using System.Drawing;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class LockedItemInfo
	{
		public long LockedItemID { get; set; }
		public long LockedItemBOID { get; set; }
		public string Record { get; set; }
		public string User { get; set; }
		public long UserId { get; set; }
		public DateTime Date { get; set; }
		public string ComputerName { get; set; }
		public Guid InctanceGUID { get; set; }
		public string ItemLock_SurviveSessionClose { get; set; }
		public string SessionGuid { get; set; }
		public Image TypePicture { get; set; }
	}
}
