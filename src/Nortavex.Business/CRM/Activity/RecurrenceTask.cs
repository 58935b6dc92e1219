/*
 * Recurring task definition that turns its recurrence pattern into task activities.
 * CreateOccurrenceItems loads block dates for a range and asks the pattern for occurrences. It
 * builds one task per occurrence, without saving it, by copying mapped Recurrence_ fields onto
 * Activity_ fields. OpenOccurrenceItem and DeleteOccurrenceItem find a stored task by recurrence
 * id and start day. OnDeleteItem removes every task tied to a recurrence when that recurrence is
 * deleted.
 */
using OblaTec.BusinessSuite.Recurrences;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using VB = Microsoft.VisualBasic;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Activity
{
	[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces")]
	[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification = "Outside of O/R mapping scope")]
	public class RecurrenceTask : RecurrenceBase, IRecurrenceItem<BusinessItem>
	{
		/// <summary>
		/// Source recurrence property and target task property pairs, copied by CreateTask through
		/// the target's ManagedValue. A new field carried from recurrences to tasks needs a pair
		/// here.
		/// </summary>
		public static readonly List<(string source, string target)> TaskCreateProperties = new List<(string, string)>
		{
			("Recurrence_Priority_Dimension_ID", "Activity_Priority_Dimension_ID"),
			("Recurrence_Flag_Dimension_ID", "Activity_Flag_Dimension_ID"),
			("Recurrence_Account_ID", "Activity_Account_ID"),
			("Recurrence_AccountContact_ID", "Activity_AccountContact_ID"),
			("Recurrence_PersonnelContact_ID", "Activity_PersonnelContact_ID"),
			("Recurrence_Project_ID", "Activity_Project_ID"),
			("Recurrence_ProjectTask_ID", "Activity_ProjectTask_ID"),
			("Recurrence_ShowTimeAs_Dimension_ID", "Activity_ShowTimeAs_Dimension_ID"),
			("Recurrence_Private_Dimension_ID", "Activity_Private_Dimension_ID"),
			("Recurrence_Subject", "Activity_Subject"),
			("Recurrence_Keywords", "Activity_Keywords"),
			("Recurrence_Remarks", "Activity_Remarks"),
			("Recurrence_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),
			("Recurrence_AssignedFrom_Personnel_ID", "Activity_AssignedFrom_Personnel_ID"),
			("Recurrence_AssignedTo_Team_ID", "Activity_AssignedTo_Team_ID")
		};

		/// <summary>
		/// Fixed value: a task recurrence never reports itself as an attendee recurrence.
		/// </summary>
		public bool IsAttendeeRecurrence
		{
			get { return false; }
		}

		/// <summary>
		/// Fixed value: no master recurrence, reported as id 0.
		/// </summary>
		public long MasterRecurrenceId
		{
			get { return 0; }
		}

		public BusinessItem CreateOccurrenceItem(DateTime date)
		{
			// The range runs from date to date, and Single throws when the pattern yields no
			// occurrence or more than one for that date.
			return CreateOccurrenceItems(date, date).Single();
		}

		/// <summary>
		/// The stored task generated for that day (by its start date), or null when there is none.
		/// </summary>
		public BusinessItem OpenOccurrenceItem(DateTime date)
		{
			Table table;
			using (var dbs = Portal.CreateDBScript())
			{
				// Only the date part of Activity_DateStart is compared, so a task whose start was
				// moved to another day is not found. When several tasks share the day, only one
				// row is used.
				dbs.AddSelect("task", @"SELECT Activity_ID, Activity_BOID
FROM terpActivities
WHERE Activity_Recurrence_ID = @1 AND CAST(Activity_DateStart AS date) = @2", ID, date.Date);
				table = dbs.Execute().GetTable("task");
			}
			var task = table.GetTableRows().Select(r => new ItemUniqueId(r.AsInt64("Activity_ID"), r.AsInt64("Activity_BOID"))).FirstOrDefault();
			// With no row, FirstOrDefault gives the default ItemUniqueId, whose IsEmpty leads to
			// null.
			return task.IsEmpty ? null : OpenTypedItem<BusinessItem>(task.Id, task.Boid);
		}

		/// <summary>
		/// Deletes the stored task of that day; false when there is none or its delete is refused.
		/// </summary>
		public bool DeleteOccurrenceItem(DateTime date)
		{
			var task = OpenOccurrenceItem(date);
			if (task == null)
			{
				return false;
			}
			// The opened item is closed in finally, whether Delete returns or throws.
			try
			{
				return task.Delete();
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(task);
			}
		}

		public IReadOnlyList<BusinessItem> CreateOccurrenceItems(DateTime startDate, DateTime endDate)
		{
			// Block dates stored for this recurrence within the range are handed to GetOccurrences
			// together with the range.
			var blockDates = new RecurrenceBlockDatesService(Portal).LoadBlockDates(new DateTimeInterval(startDate, endDate), ID);

			var data = RecurrencePattern.GetOccurrences(startDate, endDate, blockDates);
			var result = new List<BusinessItem>();
			foreach (var d in data)
			{
				// One new task per occurrence; none is saved here, and the caller decides what to
				// do with them.
				result.Add(CreateTask(d.Start, d.End));
			}

			return result;
		}

		private BusinessItem CreateTask(DateTime startDate, DateTime endDate)
		{
			var taskItem = Portal.CreateItem(Constants.Activities.Objects.Task.Guid, true);
			taskItem.Properties["Activity_DateStart"].Value = startDate;
			// The end date is set only when the recurrence has an end time; otherwise
			// Activity_DateEnd keeps the new item's value.
			if (Properties["Recurrence_TimeEnd"].IsEmpty == false)
			{
				taskItem.Properties["Activity_DateEnd"].Value = endDate;
			}
			foreach (var m in TaskCreateProperties)
			{
				taskItem.Properties[m.target].ManagedValue = Properties[m.source].Value;
			}
			taskItem.Properties["Activity_Recurrence_ID"].Value = ID;
			// The recurrence's reminder value goes into the runtime reminder duration property,
			// and the status is copied as an Int64.
			taskItem.Properties["Runtime_ReminderDuration"].Value = Properties["Recurrence_DateReminder"].Value;
			taskItem.Properties["Activity_Status_Dimension_ID"].Value = Properties["Recurrence_Status_Dimension_ID"].ValueAsInt64;

			return taskItem;
		}

		public static void OnDeleteItem(long ItemID, BusinessObjectInfo boi, DeleteInfo DeleteInfo)
		{
			// All matching ids are read without a cache update and put into a list before the
			// first delete runs. Each task is then removed unchecked through DeleteInfo.
			foreach (var task in DeleteInfo.Portal.GetTableNoCacheUpdate($@"SELECT Activity_ID, Activity_BOID
FROM terpActivities
WHERE Activity_Recurrence_ID = {ItemID}").GetTableRows()
			.Select(r=> new ItemUniqueId(r.AsInt64("Activity_ID"), r.AsInt64("Activity_BOID"))).ToList())
			{
				DeleteInfo.DeleteItemUnchecked(task.Id, task.Boid);
			}
		}
	}
}
