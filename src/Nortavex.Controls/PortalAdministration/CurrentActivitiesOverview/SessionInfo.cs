/*
 * Data row pairing a user and a type with an int count. Date is nullable, so a row may have none.
 */
using System;
using System.Drawing;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class SessionInfo
	{
		public DateTime? Date { get; set; }
		public string User { get; set; }
		public long UserId { get; set; }
		public string Type { get; set; }
		public int Count { get; set; }
		public Image TypePicture { get; set; }
	}
}
