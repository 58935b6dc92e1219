/*
 * Bundles what a current-activities screen needs: four asynchronous loaders that each return a
 * whole collection, callbacks for opening, unlocking and terminating, the caption sets, and
 * delegates for loading and saving settings. Every member is a plain settable property with no
 * checks, so a delegate that is never assigned stays null. RefreshData is how outside code asks
 * for a reload. It raises the internal RefreshDataEvent, which only code in the same assembly can
 * subscribe to.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	public class CurrentActivitiesViewInfo
	{
		public Func<Task<ICollection<CurrentActivityInfo>>> CurrentActivities_LoadDataFunc { get; set; }
		public Func<Task<ICollection<LockedItemInfo>>> LockedItems_LoadDataFunc { get; set; }
		public Func<Task<ICollection<CheckedOutDocsInfo>>> CheckedOutDocs_LoadDataFunc { get; set; }
		public Func<Task<ICollection<SessionInfo>>> Sessions_LoadDataFunc { get; set; }
		public Func<long, Task> OpenItemAction { get; set; }
		public Action<IInteractive, List<LockedItemInfo>> UnlockItemFunc { get; set; }
		public string UnlockItemCaption { get; set; }
		public Image UnlockItemIcon { get; set; }
		public Action<IInteractive, List<CurrentActivityInfo>> TerminateSessionFunc { get; set; }
		public string TerminateSessionCaption { get; set; }
		public Image TerminateSessionIcon { get; set; }
		public Action OnCloseAction { get; set; }
		public CurrentSessionsCaption CurrentSessionsCaptions { get; set; }
		public CurrentlyLockedItemsCaption CurrentlyLockedItemsCaptions { get; set; }
		public CheckedOutDocumentsCaption CheckedOutDocumentsCaptions { get; set; }
		public SessionsCaption SessionsCaptions { get; set; }
		public long CurrentUserId { get; set; }

		/// <summary>
		/// Works together with SaveWidgetSettingsAction below. The settings object they exchange
		/// carries only an opaque layout byte array.
		/// </summary>
		public Func<CurrentActivitiesUserSettingsInfo> GetWidgetSettingsFunc { get; set; }
		public Action<CurrentActivitiesUserSettingsInfo> SaveWidgetSettingsAction { get; set; }

		internal event Action RefreshDataEvent;
		/// <summary>
		/// Does nothing when no handler is subscribed, because the null-conditional invoke skips a
		/// null event.
		/// </summary>
		public void RefreshData()
		{
			RefreshDataEvent?.Invoke();
		}
	}
}
