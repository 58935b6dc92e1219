/*
 * Data row for one checked-out document, with its type, name, lock holder and lock time, and its
 * size kept as text.
 */
using System;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CheckedOutDocsInfo
	{
		public string Type { get; set; }
		public string DocumentName { get; set; }
		public string LockedBy { get; set; }
		public long LockedByUserId { get; set; }
		/// <summary>
		/// Nullable, so a row may carry no lock time at all.
		/// </summary>
		public DateTime? LockedSince { get; set; }
		public string LockedOn { get; set; }
		public string AttachmentOf { get; set; }
		public string Size { get; set; }
	}
}
