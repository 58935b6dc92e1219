/*
 * Defines an abstract base for a business item that stores a recurring series in its property bag:
 * start date, time window, pattern, end condition, assignee and descriptive fields.
 * Property-change handlers keep the derived values consistent as users edit: the end date, the
 * occurrence count and the calculated duration. Pattern fields are copied to and from an embedded
 * recurrence control once layout completes and again before saving. A save validates the pattern,
 * blocks pattern edits on an existing series and may ask before shrinking it. It then adds a
 * background job to the same database script to create, delete or update the occurrences. Once
 * saved, the item locks its pattern and time fields, and locks its end fields too after the series
 * has ended.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Common;

using Nortavex.Controls;
using Nortavex.Business;
using Nortavex.Business.Common;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;


namespace Nortavex.Business.CRM.Activity
{
	public abstract class RecurrenceBase : BusinessSuiteBase
	{
		/// <summary>
		/// Fields whose change on an existing master series adds the "Update" mode to the queued
		/// job, so occurrences are refreshed rather than rebuilt.
		/// </summary>
		private static readonly string[] itemUpdatedPropertyNames = new[]
		{
			"Recurrence_Subject",
			"Recurrence_Priority_Dimension_ID",
			"Recurrence_Flag_Dimension_ID",
			"Recurrence_Account_ID",
			"Recurrence_AccountContact_ID",
			"Recurrence_Project_ID",
			"Recurrence_ProjectTask_ID",
			"Recurrence_Resource_ID",
			"Recurrence_PersonnelContact_ID",
			"Recurrence_Personnel_ID",
			"Recurrence_AssignedTo_Team_ID",
			"Recurrence_MeetingType_Dimension_ID",
			"Recurrence_ShowTimeAs_Dimension_ID",
			"Recurrence_Category_Dimension_ID",
			"Recurrence_Private_Dimension_ID",
			"Recurrence_Keywords",
			"Recurrence_Location",
			"Recurrence_DateReminder",
			"Recurrence_Remarks",
			"Recurrence_AssignedFrom_Personnel_ID",
			"Recurrence_Status_Dimension_ID"
		};

		/// <summary>
		/// Fields that decide when occurrences fall. OnBeforeSave refuses to save an existing item
		/// when any of them has changed. The end fields are not in this list, so the end date,
		/// count and no-end flag can still be edited after creation.
		/// </summary>
		private static readonly string[] patternChangedPropertyNames = new[]
		{
			"Recurrence_Pattern_Dimension_ID",
			"Recurrence_DateStart",
			"Recurrence_TimeStart",
			"Recurrence_TimeEnd",
			"Recurrence_Interval",
			"Recurrence_WeekDayPattern",
			"Recurrence_Day",
			"Recurrence_Day_Dimension_ID",
			"Recurrence_WeekDay_Dimension_ID",
			"Recurrence_Month_Dimension_ID"
		};

		public const string DeleteByRecurrence = "deletingrecurrence";
		public const string DeleteExceptOccurrenceId = "deleteexceptoccurrenceid";
		private const string PatternDimensionPropertyName = "Recurrence_Pattern_Dimension_ID";
		private const string IntervalPropertyName = "Recurrence_Interval";
		private const string WeekDayPatternPropertyName = "Recurrence_WeekDayPattern";
		private const string WeekDayDimensionPropertyName = "Recurrence_WeekDay_Dimension_ID";
		private const string DayDimensionPropertyName = "Recurrence_Day_Dimension_ID";
		private const string DayPropertyName = "Recurrence_Day";
		private const string MonthDimensionPropertyName = "Recurrence_Month_Dimension_ID";
		/// <summary>
		/// Re-entrancy guard for OnPropertyChanged. While it is set, property writes made by a
		/// handler do not trigger further handlers. For example, when the start-date case moves the
		/// end date, the end-date case does not run.
		/// </summary>
		private bool propertyChanging;

		public DateTime StartDate
		{
			get { return Properties["Recurrence_DateStart"].ValueAsDateTime; }
			set { Properties["Recurrence_DateStart"].Value = value; }
		}

		/// <summary>
		/// A stored DateTime.MinValue reads as "no end date" and returns null. The setter compares
		/// full DateTime values, so an end earlier on the same day as the start (start 09:00, end
		/// 08:00) throws.
		/// </summary>
		public DateTime? EndDate
		{
			get
			{
				var unset = DateTime.MinValue;

				if (Properties["Recurrence_DateEnd"].ValueAsDateTime == unset)
				{
					return null;
				}

				return Properties["Recurrence_DateEnd"].ValueAsDateTime;
			}
			set
			{
				if (value == null)
				{
					Properties["Recurrence_DateEnd"].Value = null;
					return;
				}

				if (StartDate > value.Value)
				{
					throw new ArgumentException(
						string.Format("Recurrence starting on {0:d} cannot be ended on {1:d}", StartDate, value));
				}

				Properties["Recurrence_DateEnd"].Value = value.Value;
			}
		}

		public TimeSpan StartTime
		{
			get { return Properties["Recurrence_TimeStart"].ValueAsDateTime.TimeOfDay; }
			set { Properties["Recurrence_TimeStart"].Value = value; }
		}

		public TimeSpan EndTime
		{
			get { return Properties["Recurrence_TimeEnd"].ValueAsDateTime.TimeOfDay; }
			set { Properties["Recurrence_TimeEnd"].Value = value; }
		}

		/// <summary>
		/// A personnel ID of 0 means no assignee and yields ItemUniqueId.Empty. Otherwise the ID is
		/// paired with the business object ID that the portal resolves for it.
		/// </summary>
		public ItemUniqueId AssigneeUniqueId
		{
			get
			{
				long assigneeId = Properties["Recurrence_Personnel_ID"].ValueAsInt64;
				if (assigneeId == 0)
				{
					return ItemUniqueId.Empty;
				}

				return new ItemUniqueId(assigneeId, Portal.GetItemBOID(assigneeId));
			}
		}

		/// <summary>
		/// Resolved on every access from the host's "formHostRecurrenceControl" entry. Returns null
		/// when there is no host, no such entry, or the entry is not a FormHost. The explicit cast
		/// expects the hosted item to be a RecurrenceControl.
		/// </summary>
		private RecurrenceControl RecurrenceControl
		{
			get
			{
				var formHost = Host?["formHostRecurrenceControl"] as FormHost;
				return (RecurrenceControl) formHost?.BusinessItem;
			}
		}

		/// <summary>
		/// The getter builds a new pattern object from the current properties on each read, so
		/// editing the returned object writes nothing back; assign through the setter instead.
		/// </summary>
		public Business.Recurrence.Recurrence RecurrencePattern
		{
			get { return RecurrenceFactory.CreateRecurrence(this); }
			set
			{
				// Change notifications are suppressed while the pattern is written field by field,
				// so the OnPropertyChanged recalculations do not overwrite half-written values.
				// The previous flag is restored in finally, even when the check below throws.
				bool originalSuppressPropertyChanged = SuppressPropertyChanged;

				try
				{
					SuppressPropertyChanged = true;

					Properties[PatternDimensionPropertyName].Value = RecurrenceFactory.ConverPatternTypeToGuid(value.PatternType);
					Properties[IntervalPropertyName].Value = value.Interval;
					Properties["Recurrence_DateStart"].Value = value.StartDate;
					// Time fields hold the start day plus a time of day; a 09:30 start time is
					// stored as the start date at 09:30.
					Properties["Recurrence_TimeStart"].Value = value.StartDate.Date.Add(value.StartTime);
					Properties["Recurrence_TimeEnd"].Value = value.StartDate.Date.Add(value.EndTime);

					// Only the branch for the value's concrete type writes its specific fields.
					// Fields belonging to other pattern kinds keep their previous values, and a
					// value of any other type writes none.
					if (value is WeeklyRecurrence)
					{
						Properties[WeekDayPatternPropertyName].Value =
							((WeeklyRecurrence) value).DaysOfTheWeek.ToPrimeDataValue();
					}
					else if (value is MonthlyRecurrence)
					{
						Properties[DayPropertyName].Value = ((MonthlyRecurrence) value).Day;
					}
					else if (value is RelativeMonthlyRecurrence)
					{
						Properties[DayDimensionPropertyName].Value =
							RecurrenceFactory.ConverDayChoiceToGuid(((RelativeMonthlyRecurrence) value).DayChoice);
						Properties[WeekDayDimensionPropertyName].Value =
							RecurrenceFactory.ConvertWeekdayChoiceToGuid(((RelativeMonthlyRecurrence) value).WeekdayChoice);
					}
					else if (value is YearlyRecurrence)
					{
						Properties[DayPropertyName].Value = ((YearlyRecurrence) value).Day;
						Properties[MonthDimensionPropertyName].Value =
							RecurrenceFactory.ConverMonthToGuid(((YearlyRecurrence)value).Month);
					}
					else if (value is RelativeYearlyRecurrence)
					{
						Properties[MonthDimensionPropertyName].Value =
							RecurrenceFactory.ConverMonthToGuid(((RelativeYearlyRecurrence)value).Month);
						Properties[DayDimensionPropertyName].Value =
							RecurrenceFactory.ConverDayChoiceToGuid(((RelativeYearlyRecurrence) value).DayChoice);
						Properties[WeekDayDimensionPropertyName].Value =
							RecurrenceFactory.ConvertWeekdayChoiceToGuid(((RelativeYearlyRecurrence) value).WeekdayChoice);
					}

					// End condition: an open-ended series clears the end date. A positive count is
					// stored and the end date is derived from it; otherwise the end date is stored
					// and the count is derived. The derivations do nothing when the item is
					// read-only.
					Properties["Recurrence_NoEndDate"].Value = value.NoEndDate;
					if (value.NoEndDate)
					{
						Properties["Recurrence_DateEnd"].Value = null;
					}
					else if (value.NumberOfOccurrences > 0)
					{
						Properties["Recurrence_EndAfter"].Value = value.NumberOfOccurrences;
						SetEndDate();
					}
					else
					{
						Properties["Recurrence_DateEnd"].Value = value.EndDate;
						SetEndAfter();
					}

					// Round-trip check: the pattern is rebuilt from the stored properties and must
					// match the assigned value. On a mismatch the InvalidOperationException is
					// raised after the properties have already been written.
					var createdRecurrence = RecurrenceFactory.CreateRecurrence(this);
					var differences = value.GetDifferences(createdRecurrence);
					if (differences != RecurrenceDifferences.None)
					{
						throw new InvalidOperationException(
							string.Format("Assigned recurrence is different from the value: {0}", differences));
					}
				}
				finally
				{
					SuppressPropertyChanged = originalSuppressPropertyChanged;
				}

				// Runs after notifications are restored and pushes the stored pattern fields into
				// the embedded control, if there is one.
				BindToRecurrenceControl();
			}
		}

		protected override void OnCreate()
		{
			base.OnCreate();
			// New items only: each link field is prefilled through TrySetDefaultValue, using a
			// semicolon-separated pair of candidate keys.
			if (ID == 0)
			{
				TrySetDefaultValue(
					"Account_ID;Recurrence_Account_ID",
					Properties["Recurrence_Account_ID"]);
				TrySetDefaultValue(
					"AccountContact_ID;Recurrence_AccountContact_ID",
					Properties["Recurrence_AccountContact_ID"]);
				TrySetDefaultValue(
					"PersonnelContact_ID;Recurrence_PersonnelContact_ID",
					Properties["Recurrence_PersonnelContact_ID"]);
				TrySetDefaultValue(
					"Project_ID;Recurrence_Project_ID",
					Properties["Recurrence_Project_ID"]);
				TrySetDefaultValue(
					"ProjectTask_ID;Recurrence_ProjectTask_ID",
					Properties["Recurrence_ProjectTask_ID"]);
			}

			// The calculated duration, in minutes, must be added before SetDuration and before any
			// start-time change handler reads it.
			Properties.Add(
				"Runtime_Duration",
				/*dataType = */BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal,
				/*calculated = */true,
				/*contentType = */PropertyInfo.ContentType.ctNormal);

			SetDuration();
			var listItems = new ListItems(false);

			// Reminder choices come from the container-provided interval provider. ListStrict
			// limits the reminder field to these entries.
			var reminderMinutesBeforeStart = ContainerFactory.GetItem<ITimeIntervalValueProvider>(null)
				.ReminderMinutesBeforeStart.ToArray();

			DateTimeFunctions.AddMinutesToListItems(this, listItems, reminderMinutesBeforeStart);
			Properties["Recurrence_DateReminder"].ListItems = listItems;
			Properties["Recurrence_DateReminder"].ListStrict = true;

			if (ID == 0)
			{
				if (Properties["Recurrence_DateStart"].IsEmpty)
				{
					// Rounds the current time down to the full hour and adds one hour; at
					// 14:37:12.5 the start becomes 15:00 and the end 15:30.
					var now = DateTime.Now;
					now = now.Subtract(new TimeSpan(0, 0, now.Minute, now.Second, now.Millisecond))
						.AddHours(1);

					Properties["Recurrence_DateStart"].Value = now;
					Properties["Recurrence_DateEnd"].Value = now.AddHours(0.5);
				}

				// When the times are missing, they are copied from the start and end dates, so a
				// fully defaulted new item gets a 30-minute window.
				if (Properties["Recurrence_TimeStart"].IsEmpty)
				{
					Properties["Recurrence_TimeStart"].Value = Properties["Recurrence_DateStart"].Value;
					Properties["Recurrence_TimeEnd"].Value = Properties["Recurrence_DateEnd"].Value;
				}
			}

			SetReadOnly();
		}

		protected override void OnLayout()
		{
			base.OnLayout();

			// Reapplies the end-field locks from the no-end flag each time layout runs.
			QueryEndDateReadOnly();
		}

		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();

			// Runs after layout because the embedded control only exists once the form host is
			// laid out; the handler then keeps the properties in step with control edits.
			SetReadOnly();
			BindToRecurrenceControl();

			if (RecurrenceControl != null)
			{
				RecurrenceControl.PropertyChanged += RecurrenceControl_PropertyChanged;
			}
		}

		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);

			// Pulls the control's pattern into the properties first, so the checks below see what
			// the user entered in the control.
			if (!Cancel && RecurrenceControl != null)
			{
				RecurrenceControl.AssertPatternIsValid();
				BindFromRecurrenceControl();
			}

			if (ID != 0 && patternChangedPropertyNames
				.Any(x => Properties[x].HasChanged))
			{
				throw new BW2CancelledException("Recurrence pattern for existing recurrence can not be changed");
			}

			// Asks only for a visible existing item whose end was shortened. The answer starts as
			// Yes, so the save continues if the interactive callback is not run.
			if (ID != 0 && Visible && UpdateNeedOccurrencesDeletion())
			{
				YesNoResult answer = YesNoResult.Yes;

				ExecuteAsInteractive<IInteractive>(i => { answer = i.Ask(new AskInformationInfo<YesNoResult> { Message = "DeleteRecurrenceOccurrences" }); });

				if (answer != YesNoResult.Yes)
				{
					throw new BW2CancelledException("Operation cancelled");
				}
			}

			var recurrence = RecurrenceFactory.CreateRecurrence(this);

			try
			{
				// Computing one occurrence acts as a validity test. Any exception it throws
				// cancels the save with that message.
				recurrence.GetNextOccurrence(StartDate, false);
			}
			catch (Exception ex)
			{
				throw new BW2CancelledException("Invalid recurrence pattern: " + ex.Message);
			}

			if (ID == 0)
			{
				// Establish recurrence pattern start date
				try
				{
					// A new series takes the date the pattern returns for its first occurrence as
					// its stored start.
					Properties["Recurrence_DateStart"].Value = recurrence.CalculateOccurrenceDate(1);
				}
				catch (Exception ex)
				{
					throw new BW2CancelledException(
						"Failed to set recurrence start date for a new recurrence item: " + ex.Message);
				}
			}
		}

		/// <summary>
		/// Returns true only when an end field changed, the new state has an end, and either the
		/// no-end flag flipped or the end date or count went down. Old count 10 and new 6 gives
		/// true; 10 to 12 gives false. Switching to open-ended never returns true.
		/// </summary>
		private bool UpdateNeedOccurrencesDeletion()
		{
			if (Properties["Recurrence_DateEnd"].HasChanged || Properties["Recurrence_EndAfter"].HasChanged || Properties["Recurrence_NoEndDate"].HasChanged)
			{
				if (!Properties["Recurrence_NoEndDate"].ValueAsBoolean)
				{
					var newEndDate = Properties["Recurrence_DateEnd"].ValueAsDateTime.Date;
					var newOccurenceCount = Properties["Recurrence_EndAfter"].ValueAsInt32;
					var newNoEndDateValue = Properties["Recurrence_NoEndDate"].ValueAsBoolean;

					// Convert turns a null original into DateTime.MinValue, 0 or false. An
					// originally empty end date therefore never counts as shortened by date.
					var oldEndDate = Convert.ToDateTime(Properties["Recurrence_DateEnd"].OriginalValue).Date;
					var oldOccurenceCount = Convert.ToInt32(Properties["Recurrence_EndAfter"].OriginalValue);
					var oldNoEndDateValue = Convert.ToBoolean(Properties["Recurrence_NoEndDate"].OriginalValue);

					return newNoEndDateValue != oldNoEndDateValue ||
									newEndDate < oldEndDate ||
									newOccurenceCount < oldOccurenceCount;
				}
			}

			return false;
		}

		protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
		{
			base.OnSaveInternal(dbs, propertyResolver);

			// The job is added to the same database script, so it is stored together with the
			// item.
			QueueUpdateJobToDbScript(dbs);
		}

		private void QueueUpdateJobToDbScript(DBScript dbs)
		{
			// Only a master series, one with an empty Recurrence_Master_Recurrence_ID, queues the
			// occurrence job.
			if (!Properties["Recurrence_Master_Recurrence_ID"].IsEmpty)
			{
				return;
			}

			var patternChanged = Properties["Recurrence_DateEnd"].HasChanged ||
													 Properties["Recurrence_EndAfter"].HasChanged ||
													 Properties["Recurrence_NoEndDate"].HasChanged;

			var itemChanged = itemUpdatedPropertyNames.Any(x => Properties[x].HasChanged);

			var modes = new HashSet<string>();

			// A new item always requests Create. An existing item requests Create and Delete when
			// its end changed, and Update when a field in itemUpdatedPropertyNames changed. For
			// example, an existing item whose subject and end count both changed sends all three
			// modes.
			if (ID == 0)
			{
				modes.Add("Create");
			}
			else
			{
				if (patternChanged)
				{
					modes.Add("Create");
					modes.Add("Delete");
				}

				if (itemChanged)
				{
					modes.Add("Update");
				}
			}

			if (!modes.Any())
			{
				return;
			}

			var queryString = new NameValueCollection();
			queryString["RecurrenceItemGUID"] = GUID;
			queryString["Mode"] = string.Join(",", modes);

			// The job gets a fresh GUID as its identifier and finds the series through the item
			// GUID placed in the query string.
			JobEngine.AddJobToDBScript(
				dbs,
				"RecurringObjectsCreatorOnSave",
				Guid.NewGuid().ToString(),
				queryString);
		}

		protected override void OnSyncUIState(BusinessProperty reason)
		{
			base.OnSyncUIState(reason);

			// A null reason means a general refresh; only a change to the no-end flag needs the
			// end-field locks re-evaluated here.
			if (reason == null)
			{
				return;
			}

			string reasonPropertyKey = reason.Name;

			switch (reasonPropertyKey)
			{
				case "Recurrence_NoEndDate":
					QueryEndDateReadOnly();
					break;
			}
		}

		protected void QueryEndDateReadOnly()
		{
			// Holds the no-end flag: when it is true, both end fields are locked; when it is
			// false, both are unlocked.
			var isEndDateSet = Properties["Recurrence_NoEndDate"].ValueAsBoolean;

			Properties["Recurrence_DateEnd"].ReadOnly = isEndDateSet;
			Properties["Recurrence_EndAfter"].ReadOnly = isEndDateSet;
		}

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			// The base handler runs before the guard check, so it still sees the nested changes
			// that this method suppresses.
			base.OnPropertyChanged(sender, OldValue);

			if (propertyChanging)
			{
				return;
			}

			try
			{
				propertyChanging = true;

				var propertyKey = sender.Name;
				switch (propertyKey)
				{
					// Start-date changes: an empty start clears the end. If the new start is past
					// an existing end, the end moves to start plus one day; a start on day 12 with
					// an end on day 10 gives day 13. The count is then recomputed. With no end
					// date, the end is derived from the count instead.
					case "Recurrence_DateStart":
						if (sender.IsEmpty)
						{
							Properties["Recurrence_DateEnd"].Value = null;
							break;
						}

						if (!Properties["Recurrence_DateEnd"].IsEmpty)
						{
							if (Convert.ToDateTime(sender.Value) > Convert.ToDateTime(Properties["Recurrence_DateEnd"].Value))
							{
								Properties["Recurrence_DateEnd"].Value = Convert.ToDateTime(sender.Value).AddDays(1D);
							}

							SetEndAfter();
						}
						else
						{
							SetEndDate();
						}

						break;
					case "Recurrence_DateEnd":
						SetEndAfter();
						break;
					// An empty start clears the end time. A time-only entry, whose date is
					// MinValue, gets today's date added.
					case "Recurrence_TimeStart":
						if (sender.IsEmpty)
						{
							Properties["Recurrence_TimeEnd"].Value = null;
						}
						else if (sender.ValueAsDateTime.Date == DateTime.MinValue)
						{
							// If no date specified, let's set current date
							sender.Value = DateTime.Today + sender.ValueAsDateTime.TimeOfDay;
						}
						else if (!Properties["Recurrence_TimeEnd"].IsEmpty)
						{
							// Runtime_Duration still holds the minutes from before this change,
							// because SetDuration runs only after the end time is adjusted.
							double duration = Convert.ToDouble(Properties["Runtime_Duration"].Value);
							
							// If new start date is greater than end date, update end date so that to preserver duration
							var newStartDateTotalMinutes = Convert.ToDateTime(sender.Value).TimeOfDay.TotalMinutes;
							var endDateTotalMinutes = Convert.ToDateTime(Properties["Recurrence_TimeEnd"].Value).TimeOfDay.TotalMinutes;
							// For a 09:00–09:30 window (duration 30) with the start moved to
							// 10:00, the difference is 600 − 570 = 30 > 1, so the end becomes
							// 10:30.
							if (newStartDateTotalMinutes - endDateTotalMinutes > 1)
							{
								Properties["Recurrence_TimeEnd"].Value = Convert.ToDateTime(sender.Value).AddMinutes(duration);
							}
							// Else, if end date equals start date - recalculate end date in the same way.
							else if (endDateTotalMinutes - newStartDateTotalMinutes < 0.01)
							{
								if (duration < 0.01 && !Properties["Recurrence_IsAllDay"].ValueAsBoolean)
								{
									duration = 30;
								}
								Properties["Recurrence_TimeEnd"].Value = Convert.ToDateTime(sender.Value).AddMinutes(duration);
							}
						}

						SetDuration();
						break;
					case "Recurrence_TimeEnd":
						if (!sender.IsEmpty)
						{
							if (sender.ValueAsDateTime.Date == DateTime.MinValue)
							{
								// If no date specified, let's set current date
								sender.Value = DateTime.Today + sender.ValueAsDateTime.TimeOfDay;
							}
						}

						SetDuration();
						break;
					// Changes to the pattern type, count, interval or weekday pattern re-derive
					// the end date from the rebuilt pattern.
					case PatternDimensionPropertyName:
						SetEndDate();
						break;
					case "Recurrence_EndAfter":
						SetEndDate();
						break;
					case IntervalPropertyName:
						SetEndDate();
						break;
					case "Recurrence_Personnel_ID":
						// Builds the name "Recurrence_AssignedFrom_Personnel_ID". If that property
						// exists and is editable, assigning to yourself or to nobody clears the
						// assigner; otherwise the current user becomes the assigner.
						string assignedFormProperty = sender.Name.Replace(
							"_Personnel_ID",
							"_AssignedFrom_Personnel_ID");

						var assignedPersonnelIdProperty = FindProperty(assignedFormProperty);

						// field is read only like in personal activity in schedule
						if (assignedPersonnelIdProperty != null && !assignedPersonnelIdProperty.ReadOnly)
						{
							if (sender.ValueAsInt64 == Application.Portal.User.ID || sender.ValueAsInt64 == 0)
							{
								assignedPersonnelIdProperty.Value = 0;
							}
							else
							{
								assignedPersonnelIdProperty.Value = Application.Portal.User.ID;
							}
						}

						SetReadOnly();
						break;
					case "Recurrence_AssignedTo_Team_ID":
						// The assignee is required only while no team is assigned.
						SetRequiredProperties();
						break;
					case DayDimensionPropertyName:
						// Clearing the day choice resets the weekday and month choices to 0
						// through ManagedValue.
						if (sender.ValueAsInt64 == 0)
						{
							// default to 'None'
							Properties["Recurrence_Weekday_Dimension_ID"].ManagedValue = 0;
							Properties[MonthDimensionPropertyName].ManagedValue = 0;
						}
						break;
					case WeekDayPatternPropertyName:
						SetEndDate();
						break;
				}
			}
			finally
			{
				propertyChanging = false;
			}
		}

		protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
		{
			// Setting cancel rejects the new value. The balloon message appears only when a
			// control is found for the property.
			base.OnPropertyValidate(sender, ref NewValue, ref cancel);

			switch (sender.Name)
			{
				case "Recurrence_EndAfter":
					// The count must be positive; 0, negative numbers and a null (converted to 0)
					// are rejected.
					if (Convert.ToInt32(NewValue) <= 0)
					{
						sender.FindControl()
							?.BalloonBox(GetCaptionByKey("ValidationRule_Activity_Recurrence_EndAfter"), "", "msgbox2",
										 null);
						cancel = true;
						break;
					}
					break;
				case "Recurrence_DateEnd":
					var endDate = Convert.ToDateTime(NewValue);
					// Compared by date only, so an end on the start day is allowed. MinValue
					// passes, which lets the end date be cleared.
					if (endDate != DateTime.MinValue &&
						endDate.Date.CompareTo(Properties["Recurrence_DateStart"].ValueAsDateTime.Date) < 0)
					{
						sender.FindControl()
							?.BalloonBox(GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"), "", "msgbox2",
										 null);
						cancel = true;
					}
					break;
				case "Recurrence_TimeEnd":
					var startTime = Convert.ToDateTime(Properties["Recurrence_TimeStart"].Value);
					if (startTime != DateTime.MinValue)
					{
						// Compares times of day only: start 10:00 and end 09:45 is rejected, while
						// equal times pass. The check is skipped when the start converts to
						// DateTime.MinValue.
						if (startTime.TimeOfDay.TotalMinutes > Convert.ToDateTime(NewValue).TimeOfDay.TotalMinutes)
						{
							sender.FindControl()
								?.BalloonBox(GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"), "", "msgbox2",
											 null);
							cancel = true;
						}
					}
					break;
				case "Recurrence_Private_Dimension_ID":
					// Private and manager security levels require an assignee. Errors from showing
					// the balloon are swallowed so the rejection still applies.
					if (SuppressSubRequests)
						break;
					var dimensionId = Convert.ToInt64(NewValue);
					if (dimensionId == Constants.Common.Dimensions.SecurityPrivate.Id ||
						dimensionId == Constants.Common.Dimensions.SecurityManager.Id)
					{
						if (Properties["Recurrence_Personnel_ID"].ValueAsInt64 ==
							0)
						{
							try
							{
								sender.FindControl()
									?.BalloonBox(
										GetCaptionByKey("ValidationRule_Activity_Private_Dimension_ID"),
										"",
										"msgbox2",
										null);
							}
							catch
							{
							}
							cancel = true;
						}
					}
					break;
			}
		}

		protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
		{
			base.OnPostServerEvent(se, ref cancel);

			// Because && binds tighter than ||, every update event passes this test, while a
			// delete event passes only for a long Item_ID equal to this item's ID.
			if (se.EventType == ServerEventEnum.UpdateEvent ||
				se.EventType == ServerEventEnum.DeleteEvent &&
				se.Item_ID is long &&
				Convert.ToInt64(se.Item_ID) == ID)
			{
				if (IsPrivate())
				{
					// For a private item, the event is posted to the assignee and, if different
					// and non-zero, to the assigner. The original event is then cancelled. A
					// delete is redirected only when the privacy level did not change in this
					// edit.
					if (se.EventType == ServerEventEnum.UpdateEvent || !Properties["Recurrence_Private_Dimension_ID"].HasChanged)
					{
						var assigneeId = Properties["Recurrence_Personnel_ID"]
							.ValueAsInt64;
						if (assigneeId != 0)
						{
							PostServerEvent(se.Dbs, se.EventType, se.Source_ID, assigneeId, se.Filter);
							var assignerId = Properties["Recurrence_AssignedFrom_Personnel_ID"]
								.ValueAsInt64;
							if (assigneeId != assignerId && assignerId != 0)
							{
								PostServerEvent(se.Dbs, se.EventType, se.Source_ID, assignerId, se.Filter);
							}

							cancel = true;
						}
					}
				}
			}
		}

		protected override void OnServerEventItemCreated(long ItemID, BusinessObjectInfo boi)
		{
			base.OnServerEventItemCreated(ItemID, boi);

			// Once this item's creation event arrives, ID is non-zero, so SetReadOnly now takes
			// the existing-item branch.
			if (Visible && boi.GUID == BusinessObject.GUID && ItemID == ID)
			{
				SetReadOnly();
			}
		}

		public virtual bool IsPrivate()
		{
			// Only the SecurityPrivate level counts here. Validation also treats SecurityManager
			// as requiring an assignee.
			return Properties["Recurrence_Private_Dimension_ID"].ValueAsInt64 ==
				Constants.Common.Dimensions.SecurityPrivate.Id;
		}
		protected override void SetReadOnly()
		{
			base.SetReadOnly();

			// An existing series locks the control and the start and time fields. If it has an end
			// on or before today, all three end fields are locked too; otherwise the no-end flag
			// decides.
			if (ID != 0)
			{
				if (RecurrenceControl != null)
				{
					RecurrenceControl.ForceReadOnly = true;
				}

				Properties["Recurrence_DateStart"].ReadOnly = true;
				Properties["Recurrence_TimeStart"].ReadOnly = true;
				Properties["Recurrence_TimeEnd"].ReadOnly = true;

				var originalOccurrenceEndDate = Convert.ToDateTime(Properties["Recurrence_DateEnd"].Value);
				var endDate = originalOccurrenceEndDate.Date;

				// Recurrence, once ended, cannot be changed anymore
				if (!Properties["Recurrence_NoEndDate"].ValueAsBoolean && endDate <= DateTime.Today)
				{
					Properties["Recurrence_DateEnd"].ReadOnly = true;
					Properties["Recurrence_EndAfter"].ReadOnly = true;
					Properties["Recurrence_NoEndDate"].ReadOnly = true;
					return;
				}

				// This runs last so that an open-ended series still locks the end date and the
				// count. An ended series returns above, so its locks are kept.
				QueryEndDateReadOnly();
				return;
			}

			// For new items, the assignee field is locked only when another user did the
			// assigning. An assigner ID of 0 or the current user's ID leaves it editable.
			long assigneePersonnelId = Properties["Recurrence_AssignedFrom_Personnel_ID"].ValueAsInt64;
			Properties["Recurrence_Personnel_ID"].ReadOnly = assigneePersonnelId != 0 &&
																assigneePersonnelId != Portal.User.ID;
			SetRequiredProperties();
		}

		protected virtual void SetRequiredProperties()
		{
			Properties["Recurrence_Personnel_ID"].RequiresValue =
				Properties["Recurrence_AssignedTo_Team_ID"].IsEmpty;
		}

		private void SetEndAfter()
		{
			if (ReadOnly)
			{
				return;
			}

			// Strips the pattern's end condition, applies the stored end date, and reads how many
			// occurrences fit. A null count means no bound, so the item becomes open-ended with
			// EndAfter reset to 1.
			var recurrence = RecurrenceFactory.CreateRecurrence(this);
			recurrence.SetNoEndDate();
			recurrence.EndDate = Properties["Recurrence_DateEnd"].ValueAsDateTime;
			var numberOfOccurrences = recurrence.EffectiveNumberOfOccurrences;

			if (!numberOfOccurrences.HasValue)
			{
				Properties["Recurrence_EndAfter"].Value = 1;
				Properties["Recurrence_NoEndDate"].Value = true;
			}
			else
			{
				Properties["Recurrence_EndAfter"].Value = numberOfOccurrences;
				Properties["Recurrence_NoEndDate"].Value = false;
			}
		}

		private void SetEndDate()
		{
			if (ReadOnly)
			{
				return;
			}

			// Sets the guard itself, restoring the previous value afterwards, so writing the end
			// date does not run the Recurrence_DateEnd case, which would recompute the count from
			// that date.
			var originalSuppressPropertyChanged = propertyChanging;

			try
			{
				propertyChanging = true;
				var endDate = RecurrenceFactory.CreateRecurrence(this).EffectiveEndDate;

				if (endDate == null)
				{
					Properties["Recurrence_DateEnd"].Value = null;
					return;
				}

				Properties["Recurrence_DateEnd"].Value = endDate.Value;
			}
			finally
			{
				propertyChanging = originalSuppressPropertyChanged;
			}
		}

		private void SetDuration()
		{
			if (ReadOnly)
			{
				return;
			}

			const double minimalMinutes = 0.001;

			if (!Properties["Recurrence_TimeEnd"].IsEmpty &&
				!Properties["Recurrence_TimeStart"].IsEmpty)
			{
				var startTimeSpan = Convert.ToDateTime(Properties["Recurrence_TimeStart"].Value)
					.TimeOfDay;
				var endTimeSpan = Convert.ToDateTime(Properties["Recurrence_TimeEnd"].Value).TimeOfDay;
				// Uses times of day only: 09:00 to 10:15 gives 75. With both times after midnight,
				// an end at or before the start gives 30; 14:00 to 13:00 becomes 30. If either
				// time is exactly midnight, the rounded difference is stored, so 00:00 to 01:30
				// gives 90.
				var durationTimeSpan = endTimeSpan.Subtract(startTimeSpan);
				if (durationTimeSpan.TotalMinutes < minimalMinutes
					&& startTimeSpan.TotalMinutes > minimalMinutes
					&& endTimeSpan.TotalMinutes > minimalMinutes)
				{
					Properties["Runtime_Duration"].Value = 30;
				}
				else
				{
					Properties["Runtime_Duration"].Value = (int) Math.Round(durationTimeSpan.TotalMinutes);
				}
			}
			else
			{
				Properties["Runtime_Duration"].Value = 0;
			}
		}

		protected RecurrenceBase()
		{
		}

		/// <summary>
		/// Copies the seven pattern fields into the control; does nothing when no control is
		/// hosted.
		/// </summary>
		private void BindToRecurrenceControl()
		{
			if (RecurrenceControl == null)
			{
				return;
			}

			RecurrenceControl.PatternDimensionId = Properties[PatternDimensionPropertyName].ValueAsInt64;
			RecurrenceControl.Interval = Properties[IntervalPropertyName].ValueAsInt32;
			RecurrenceControl.WeekDayPattern = Properties[WeekDayPatternPropertyName].ValueAsInt32;
			RecurrenceControl.WeekDayDimensionId = Properties[WeekDayDimensionPropertyName].ValueAsInt64;
			RecurrenceControl.DayDimensionId = Properties[DayDimensionPropertyName].ValueAsInt64;
			RecurrenceControl.Day = Properties[DayPropertyName].ValueAsInt32;
			RecurrenceControl.MonthDimensionId = Properties[MonthDimensionPropertyName].ValueAsInt64;
		}

		private void BindFromRecurrenceControl()
		{
			if (RecurrenceControl == null)
			{
				return;
			}

			// These writes go through OnPropertyChanged, so pattern, interval and weekday-pattern
			// changes also re-derive the end date.
			Properties[PatternDimensionPropertyName].Value = RecurrenceControl.PatternDimensionId;
			Properties[IntervalPropertyName].Value = RecurrenceControl.Interval;
			Properties[WeekDayPatternPropertyName].Value = RecurrenceControl.WeekDayPattern;
			Properties[WeekDayDimensionPropertyName].Value = RecurrenceControl.WeekDayDimensionId;
			Properties[DayDimensionPropertyName].Value = RecurrenceControl.DayDimensionId;
			Properties[DayPropertyName].Value = RecurrenceControl.Day;
			Properties[MonthDimensionPropertyName].Value = RecurrenceControl.MonthDimensionId;
		}

		private void RecurrenceControl_PropertyChanged(BusinessProperty sender, object OldValue)
		{
			// Any edit in the control pulls all seven pattern fields back into the properties.
			BindFromRecurrenceControl();
		}
	}
}
