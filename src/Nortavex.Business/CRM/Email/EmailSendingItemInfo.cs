/*
 * Holds one queue row's priority and scheduled time, as read back by CanSetImmediately.
 */
using System;

namespace Nortavex.Business.CRM.Email
{
	internal class EmailSendingItemInfo
	{
		public int Priority { get; set; }
		public DateTime Time { get; set; }
	}
}
