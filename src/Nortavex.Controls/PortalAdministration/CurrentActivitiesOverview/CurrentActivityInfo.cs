/*
 * Data row for one current activity. It is identified three ways, by unique id, session guid and
 * numeric session id, and also holds the user, timing, computer name and icon.
 */
using System;
using System.Drawing;
using Nortavex.ObjectModel;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CurrentActivityInfo
	{
		public ItemUniqueId UniqueID { get; set; }
		public string User { get; set; }
		public DateTime Start { get; set; }
		public DateTime LastActive { get; set; }
		public string ComputerName { get; set; }
		public string SessionGuid { get; set; }
		public long SessionId { get; set; }
		public long SessionUserId { get; set; }
		public Image TypePicture { get; set; }
	}
}
