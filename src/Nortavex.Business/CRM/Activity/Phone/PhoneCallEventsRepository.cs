/*
 * Stores and reads phone call events in the terpPhoneCallEvents table through the portal's
 * database layer. AddEvent inserts one row on a background task, stamps it with the current portal
 * user and only logs a failure. LoadEvents returns every row of each caller number whose latest
 * event is older than a configured timeout. DeleteEvents only queues removal of rows into a script
 * that its caller executes.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Nortavex.Business;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Activity.Phone
{
	public class PhoneCallEventsRepository : IPhoneCallEventsRepository
	{
		private readonly Portal portal;
		private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Client.Tapi");

		public PhoneCallEventsRepository(Portal portal)
		{
			this.portal = portal;
		}

		public void AddEvent(PhoneCallEvent phoneCallEvent)
		{
			// The insert runs on a thread-pool task and the task is not returned, so the caller
			// returns at once, cannot await the write, and only sees failures in the trace log.
			Task
				.Run(() =>
				     	{
				     		 try
						     {
							    // The event type is written as its integer value, and the
							    // personnel id is read from portal.User when the task runs, not
							    // from the event itself.
							    var commandText =
								 	$@"INSERT INTO terpPhoneCallEvents (PhoneCallEvent_EventType, 
PhoneCallEvent_CallId, PhoneCallEvent_Personnel_Id, 
PhoneCallEvent_CallerNumber, PhoneCallEvent_CalledNumber) 
VALUES ({(int) phoneCallEvent.EventType}, {phoneCallEvent.CallId}, {portal.User.ID}, 
{BW2GlobalModule.CDBStr(phoneCallEvent.CallerNumber)}, {BW2GlobalModule.CDBStr(phoneCallEvent.CalledNumber)})";

							     using (var odbs = portal.CreateDBScript())
							     {
								     odbs.AddBeginTransaction();
							    	 odbs.AddCommitAllTransactionsOnExecute();
								     odbs.AddSQL(commandText);
								     odbs.Execute();
							     }	
						     }
						     catch (System.Exception ex)
						     {
							     ts.Error(ex, "Failed to add phone call event to queue.");
						     }
				     	});
		}

		public void DeleteEvents(DBScript dbs, IEnumerable<long> eventIds)
		{
			// Nothing runs here: the delete executes with the rest of dbs. Example: ids 4 and 9
			// give IN (4,9).
			dbs.AddSQL($"DELETE FROM terpPhoneCallEvents WHERE PhoneCallEvent_Id IN ({string.Join(",", eventIds)})");
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2100", Justification = "Constant value to format string")]
		public IEnumerable<PhoneCallEvent> LoadEvents()
		{
			// The CTE takes each caller number's latest event date, and the join keeps all rows of
			// that caller only when that date is older than now minus the timeout. Example: with
			// 120 seconds, a caller last heard 60 s ago is left out entirely, while all rows of
			// one last heard 5 minutes ago are returned.
			string commandText = $@"WITH calls(PhoneCallEvent_CallerNumber, PhoneCallEvent_Date) AS (
  SELECT PhoneCallEvent_CallerNumber, MAX(PhoneCallEvent_Date) AS PhoneCallEvent_Date 
  FROM terpPhoneCallEvents 
  GROUP BY PhoneCallEvent_CallerNumber
) 
SELECT  tb.*
FROM terpPhoneCallEvents tb 
  INNER JOIN calls ON tb.PhoneCallEvent_CallerNumber = calls.PhoneCallEvent_CallerNumber 
  AND calls.PhoneCallEvent_Date < DATEADD(ss, {-Constants.Activities.Registry.MissingCallProcessingTimeoutSeconds.Value}, GETDATE())";

			OblaTec.BW2Browser.Tools.Table result = portal.GetTable(commandText);
			var ret = new List<PhoneCallEvent>();
			for (int i = 0; i < result.RowCount; i++)
			{
				// Arguments follow the constructor order: type, call id, caller, called, personnel
				// id, date, event id; the type column is read as a byte, then cast.
				ret.Add(
					new PhoneCallEvent(
				(PhoneCallEventType)System.Convert.ToByte(result.GetValue(i, "PhoneCallEvent_EventType")),
						result.GetValueAsInt32(i, "PhoneCallEvent_CallId"),
						result.GetValueAsString(i, "PhoneCallEvent_CallerNumber"),
						result.GetValueAsString(i, "PhoneCallEvent_CalledNumber"),
						result.GetValueAsInt64(i, "PhoneCallEvent_Personnel_Id"),
						result.GetValueAsDateTime(i, "PhoneCallEvent_Date"),
result.GetValueAsInt64(i, "PhoneCallEvent_Id"))
					);
			}
			return ret;
		}
	}
}
