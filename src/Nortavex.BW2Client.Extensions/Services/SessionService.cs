/*
 * Ends user sessions through a database script that opens a transaction, posts a save-and-close
 * shutdown server event, removes locks and license leases, and stamps Session_End. All of this
 * runs in one Execute call. CloseActiveSessions targets every session except the portal's own,
 * while CloseSessionById targets one session by guid and id. IsSessionAlive reports whether a
 * session with that guid has no end time.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Services;

public class SessionService : ISessionService
{
	private Portal portal;

	private IServerEventService serverEventService;

	public SessionService(Portal portal, IServerEventService serverEventService)
	{
		this.portal = portal;
		this.serverEventService = serverEventService;
	}

	public void CloseActiveSessions()
	{
		using DBScript dBScript = portal.CreateDBScript();
		// The script begins a transaction and commits on execute, so the event and the statements
		// added later run together.
		dBScript.AddBeginTransaction();
		dBScript.AddCommitAllTransactionsOnExecute();
		// The event's source is the item id looked up from the portal's GUID.
		long iDbyGUID = portal.GetItemIDbyGUID(portal.GUID);
		ServerEventContext targetContext = new ServerEventContext(dBScript);
		ServerEventInfo e = new ServerEventInfo(ServerEventEnum.ShuttingDownEvent_SaveAndClose)
		{
			SourceId = iDbyGUID,
			FilterValue = "Solution upgrade"
		};
		serverEventService.PostEvent(targetContext, e);
		// Locks flagged to survive session close are kept.
		dBScript.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose = 0 AND ItemLock_Session_Guid <> '" + portal.SessionGuid + "'");
		dBScript.AddSQL("DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid <> '" + portal.SessionGuid + "'");
		// Only sessions still open are stamped with the server's current time.
		dBScript.AddSQL($"UPDATE tbw2Sessions SET Session_End=getdate() WHERE Session_End IS NULL AND Session_ID <> {portal.SessionID}");
		dBScript.Execute();
	}

	public void CloseSessionById(string sessionGuid, long sessionId)
	{
		using DBScript dBScript = portal.CreateDBScript();
		dBScript.AddBeginTransaction();
		dBScript.AddCommitAllTransactionsOnExecute();
		long iDbyGUID = portal.GetItemIDbyGUID(portal.GUID);
		ServerEventContext targetContext = new ServerEventContext(dBScript);
		ServerEventInfo e = new ServerEventInfo(ServerEventEnum.ShuttingDownEvent_SaveAndClose)
		{
			SourceId = iDbyGUID,
			FilterValue = "Terminate user session",
			DestinationId = sessionId
		};
		serverEventService.PostEvent(targetContext, e);
		// Locks are read now, before Execute, and each is released through AddUnlockItem with its
		// item id and business object id.
		Dictionary<long, long> lockedItemsBySessionGuid = GetLockedItemsBySessionGuid(sessionGuid);
		if (lockedItemsBySessionGuid.Any())
		{
			foreach (KeyValuePair<long, long> item in lockedItemsBySessionGuid)
			{
				dBScript.AddUnlockItem(item.Key, item.Value);
			}
		}
		dBScript.AddSQL("DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid = " + BW2GlobalModule.CDBStr(sessionGuid));
		dBScript.AddSQL($"UPDATE tbw2Sessions SET Session_End=getdate() WHERE Session_End IS NULL AND Session_ID = {sessionId}");
		dBScript.Execute();
	}

	public bool IsSessionAlive(string sessionGuid)
	{
		string tableSql = "Select 1 FROM tbw2Sessions WHERE Session_Guid = " + BW2GlobalModule.CDBStr(sessionGuid) + " and Session_End is null";
		if (DataTableProviderHelper.GetTableRows(portal.GetTable(tableSql)).Any())
		{
			return true;
		}
		return false;
	}

	private Dictionary<long, long> GetLockedItemsBySessionGuid(string sessionGuid)
	{
		string tableSql = "Select ItemLock_Item_ID, ItemLock_Item_BOID FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose = 0 AND ItemLock_Session_Guid = " + BW2GlobalModule.CDBStr(sessionGuid);
		IEnumerable<ITableRow> tableRows = DataTableProviderHelper.GetTableRows(portal.GetTable(tableSql));
		if (tableRows.Any())
		{
			// Keyed by item id with the business object id as value; a repeated item id would make
			// ToDictionary throw ArgumentException.
			return tableRows.ToDictionary((ITableRow s) => System.Convert.ToInt64(s["ItemLock_Item_ID"]), (ITableRow k) => System.Convert.ToInt64(k["ItemLock_Item_BOID"]));
		}
		return new Dictionary<long, long>();
	}
}
