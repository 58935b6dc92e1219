/*
 * Reports permission and lock state for an item, with a message that defaults to empty.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
	public class CheckItemResult
	{
		public Boolean HasPermission { get; set; }

		public Boolean IsLocked { get; set; }

		public String ResultMessage = String.Empty;
	}
}
