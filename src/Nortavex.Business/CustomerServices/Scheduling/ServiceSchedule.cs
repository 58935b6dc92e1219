/*
 * Calculates service occurrences for maintenance object service assignments. For the requested
 * ids, GetPolicies loads each active assignment's recurrence settings and its latest stored
 * occurrence date in one database call. It wraps each assignment in a
 * SchedulingByRecurrencePatternPolicy tagged with the service, object and assignment ids. The
 * public methods ask every policy for either its single next occurrence or all occurrences in a
 * range, and return ServiceOccurrenceData. A failure inside a policy is traced and rethrown as a
 * LocalizableException naming the maintenance object and the dates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Recurrence;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CustomerServices.Scheduling
{
	/// <inheritdoc/>
	public class ServiceSchedule : IServiceSchedule
	{
		/// <summary>
		/// Default trace source for customer service business operations
		/// </summary>
		protected static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Business.CustomerService");
		protected readonly OblaTec.BW2Browser.Portal portal;

		/// <summary>
		/// Create a new instance of <see cref="ServiceSchedule"/> class
		/// </summary>
		/// <param name="portal">Portal instance</param>
		public ServiceSchedule(OblaTec.BW2Browser.Portal portal)
		{
			this.portal = portal;
		}

		/// <inheritdoc/>
		public ServiceOccurrenceData GetNextServiceOccurrence(long maintenanceObjectServiceId, DateTime startDate, DateTime? endDate, bool excludeExisting)
		{
			// Returns null when the id is inactive or unknown, or when no occurrence falls within
			// the range.
			return GetNextServiceOccurrences(new[] { maintenanceObjectServiceId }, startDate, endDate, excludeExisting).FirstOrDefault();
		}

		/// <inheritdoc/>
		public IReadOnlyList<ServiceOccurrenceData> GetNextServiceOccurrences(IEnumerable<long> maintenanceObjectServiceIds, DateTime startDate, DateTime? endDate, bool excludeExisting)
		{
			// Gives at most one result per policy; a policy whose next occurrence lies past
			// endDate or the recurrence's effective end is dropped. An empty id list throws
			// ArgumentException from GetPolicies.
			return GetPolicies(maintenanceObjectServiceIds)
				.Select(policy => CreateNextOccurrence(startDate, endDate, excludeExisting, policy))
				.Where(occurrence => occurrence != null)
				.ToList();
		}

		/// <inheritdoc/>
		public IReadOnlyList<ServiceOccurrenceData> GetServiceOccurrences(long maintenanceObjectServiceId, DateTime startDate, DateTime endDate)
		{
			return GetServiceOccurrences(new[] { maintenanceObjectServiceId }, startDate, endDate);
		}

		/// <inheritdoc/>
		public IReadOnlyList<ServiceOccurrenceData> GetServiceOccurrences(IEnumerable<long> maintenanceObjectServiceIds, DateTime startDate, DateTime endDate)
		{
			// Results come in policy row order, and within each policy in the policy's own order.
			return GetPolicies(maintenanceObjectServiceIds)
				.SelectMany(policy => CreateOccurrences(startDate, endDate, policy))
				.Where(occurrence => occurrence != null)
				.ToList();

		}

		protected ServiceOccurrenceData CreateNextOccurrence(DateTime startDate, DateTime? endDate, bool excludeExisting, ServiceSchedulingPolicy policy)
		{
			if (policy == null)
			{
				return null;
			}
			try
			{
				// With excludeExisting set and a stored latest date, the policy starts from that
				// date instead of startDate.
				var result = policy.Policy.GetNextOccurrence(startDate, excludeExisting);
				if (result == null)
				{
					return null;
				}
				// Full DateTime values are compared, so an occurrence with a time of day on the
				// end date itself is later than an end date at midnight and is dropped.
				if (endDate != null && (result.Date > endDate))
				{
					return null;
				}
				return new ServiceOccurrenceData
				{
					ServiceId = policy.ServiceId,
					ServiceTargetId = policy.ServiceTargetId,
					ServiceAssignmentId = policy.ServiceAssignmentId,
					Date = result.Date,
					Index = result.Index
				};
			}
			catch (Exception exception)
			{
				// Any exception from the policy is traced and replaced by a LocalizableException
				// that keeps only the original message text.
				trace.Error1(exception, "Failed to create next occurrence for maintenance object {0} starting from {1:d}", policy.ServiceTargetId, startDate);
				var localEx = new LocalizableException("GetServiceOccurrencesError", "Failed to calculate service occurrences for maintenance object [{maintenanceObject:Medium}] between [{start:d}] and [{end:d}]: [{error}]");
				localEx.LocalizableMessage.SetId("maintenanceObject", policy.ServiceTargetId);
				localEx.LocalizableMessage.SetDateTime("start", startDate);
				// Without an end date, the end placeholder is left unset.
				if (endDate != null)
				{
					localEx.LocalizableMessage.SetDateTime("end", endDate.Value);
				}
				localEx.LocalizableMessage.SetString("error", exception.Message);
				throw localEx;
			}
		}

		protected IEnumerable<ServiceOccurrenceData> CreateOccurrences(DateTime startDate, DateTime endDate, ServiceSchedulingPolicy policy)
		{
			if (policy == null)
			{
				return Array.Empty<ServiceOccurrenceData>();
			}
			try
			{
				// GetOccurrences runs inside the try, so its failures are wrapped. The projection
				// to ServiceOccurrenceData is lazy, though, and runs later when the caller
				// enumerates, outside this try.
				return policy.Policy.GetOccurrences(startDate, endDate).Select(occurrenceDateAndIndex => new ServiceOccurrenceData
				{
					ServiceId = policy.ServiceId,
					ServiceTargetId = policy.ServiceTargetId,
					ServiceAssignmentId = policy.ServiceAssignmentId,
					Date = occurrenceDateAndIndex.Date,
					Index = occurrenceDateAndIndex.Index
				}).Where(occurrence => occurrence != null);
			}
			catch (Exception exception)
			{
				trace.Error1(exception, "Failed to create occurrences for maintenance object {0} between {1:d} and {2:d}]", policy.ServiceTargetId, startDate, endDate);
				var localEx = new LocalizableException("GetServiceOccurrencesError", "Failed to calculate service occurrences for maintenance object [{maintenanceObject:Medium}] between [{start:d}] and [{end:d}]: [{error}]");
				localEx.LocalizableMessage.SetId("maintenanceObject", policy.ServiceTargetId);
				localEx.LocalizableMessage.SetDateTime("start", startDate);
				localEx.LocalizableMessage.SetDateTime("end", endDate);
				localEx.LocalizableMessage.SetString("error", exception.Message);
				throw localEx;
			}
		}

		/// <summary>
		/// Creates and returns collection of scheduling policies based on given maintenance service assignments.
		/// </summary>
		/// <param name="maintenanceObjectServiceIds">Maintenance service assignments Ids</param>
		/// <returns>List of created policies</returns>
		/// <exception cref="System.InvalidOperationException">Thrown when policy cannot be created</exception>
		/// <exception cref="System.ArgumentException">Thrwon when <paramref name="maintenanceObjectServiceIds"/> is empty</exception>
		protected virtual IReadOnlyList<ServiceSchedulingPolicy> GetPolicies(IEnumerable<long> maintenanceObjectServiceIds)
		{
			// Rejecting an empty list means GetTables never builds an empty IN list. The exception
			// message is the parameter name.
			if (maintenanceObjectServiceIds.Any() == false)
			{
				throw new ArgumentException(nameof(maintenanceObjectServiceIds));
			}
			var tables = GetTables(maintenanceObjectServiceIds);
			// The second result set holds the latest stored occurrence date per assignment. GROUP
			// BY makes the keys unique, so ToDictionary meets no duplicates.
			var dictionaryOfLatestOccurrenceDates = tables[1].GetTableRows().ToDictionary(r => Convert.ToInt64(r["MaintenanceServiceOccurrence_MaintenanceObjectService_ID"]), r => Convert.ToDateTime(r["LatestOccurrenceDate"]));
			var table = tables[0];
			// Ids with no active row produce no policy and are dropped silently rather than
			// reported.
			if (table.RowCount == 0)
			{
				return Array.Empty<ServiceSchedulingPolicy>();
			}

			var policies = new List<ServiceSchedulingPolicy>();
			for (int i = 0; i < table.RowCount; i++)
			{
				var maintenanceObjectServiceId = table.GetValueAsInt64(i, "MaintenanceObjectService_ID");
				var maintenanceObjectId = table.GetValueAsInt64(i, "MaintenanceObjectService_MaintenanceObject_ID");
				var maintenanceServiceId = table.GetValueAsInt64(i, "MaintenanceService_ID");

				// The recurrence is built from row i of the whole table, including its aliased
				// Recurrence_* columns. A null result throws and aborts the whole call, so one
				// unusable pattern fails every id in the batch.
				var recurrence = RecurrenceFactory.CreateRecurrence(table, i, this.portal);
				if (recurrence == null)
				{
					throw new InvalidOperationException($"Failed to create recurrence based on pattern for maintenance object service id {maintenanceObjectServiceId}");
				}
				DateTime? lastOccurrenceDate = null;
				// An assignment with no stored occurrence keeps a null date, so its policy starts
				// from startDate.
				if (dictionaryOfLatestOccurrenceDates.ContainsKey(maintenanceObjectServiceId))
				{
					lastOccurrenceDate = dictionaryOfLatestOccurrenceDates[maintenanceObjectServiceId];
				}

				var policy = new ServiceSchedulingPolicy
				{
					ServiceId = maintenanceServiceId,
					ServiceTargetId = maintenanceObjectId,
					ServiceAssignmentId = maintenanceObjectServiceId,
					Policy = new SchedulingByRecurrencePatternPolicy
					{
						Recurrence = recurrence,
						LastOccurrenceDate = lastOccurrenceDate
					}
				};


				policies.Add(policy);
			}
			return policies;
		}

		private OblaTec.BW2Browser.Tools.Table[] GetTables(IEnumerable<long> maintenanceObjectServiceIds)
		{
			// One call returns two result sets: index 0 holds the active assignments with their
			// recurrence columns, and index 1 the latest occurrence dates. The ids are joined with
			// commas into both IN lists. Recurrence_EndAfter is always NULL, and the time columns
			// reuse the start and end dates. The second query has no active filters.
			return this.portal.GetTables(
				@"SELECT MaintenanceObjectService_ID
, MaintenanceObjectService_MaintenanceObject_ID, MaintenanceService_ID
, MaintenanceObjectService_RecurrencePattern_Dimension_ID AS Recurrence_Pattern_Dimension_ID
, MaintenanceObjectService_RecurrenceInterval AS Recurrence_Interval
, MaintenanceObjectService_RecurrenceWeekDayPattern AS Recurrence_WeekDayPattern
, MaintenanceObjectService_RecurrenceWeekDay_Dimension_ID AS Recurrence_WeekDay_Dimension_ID
, MaintenanceObjectService_RecurrenceDay_Dimension_ID AS Recurrence_Day_Dimension_ID
, MaintenanceObjectService_RecurrenceStartDate AS Recurrence_DateStart
, MaintenanceObjectService_RecurrenceEndDate AS Recurrence_DateEnd
, CAST(NULL AS INT) AS Recurrence_EndAfter
, ~CAST(ISNULL(MaintenanceObjectService_RecurrenceEndDate, 0) AS BIT) AS Recurrence_NoEndDate
, MaintenanceObjectService_RecurrenceDay AS Recurrence_Day
, MaintenanceObjectService_RecurrenceMonth_Dimension_ID AS Recurrence_Month_Dimension_ID
, MaintenanceObjectService_RecurrenceStartDate Recurrence_TimeStart
, MaintenanceObjectService_RecurrenceEndDate AS Recurrence_TimeEnd
FROM terpMaintenanceObjectsServices
JOIN terpMaintenanceServices ON MaintenanceService_ID = MaintenanceObjectService_MaintenanceService_ID
JOIN terpMaintenanceObjects ON MaintenanceObject_ID = MaintenanceObjectService_MaintenanceObject_ID
WHERE MaintenanceObjectService_ID IN (" + string.Join(",", maintenanceObjectServiceIds) +
@")
AND MaintenanceObjectService_Active = 1
AND MaintenanceService_Active = 1
AND MaintenanceObject_Active = 1",
				@"SELECT MaintenanceServiceOccurrence_MaintenanceObjectService_ID
, MAX(MaintenanceServiceOccurrence_Date) AS LatestOccurrenceDate
FROM terpMaintenanceServiceOccurrences
WHERE MaintenanceServiceOccurrence_MaintenanceObjectService_ID IN (" + string.Join(",", maintenanceObjectServiceIds) +
@")
GROUP BY MaintenanceServiceOccurrence_MaintenanceObjectService_ID");
		}
	}
}
