/*
 * Backs an editor for a recurrence pattern. It registers runtime properties for the pattern type,
 * interval, numeric day, day/weekday/month dimensions, an integer weekday pattern and one checkbox
 * per weekday, then keeps them consistent as the user edits. OnCreate must run first, because
 * every typed accessor indexes Properties by these names. Change notifications drive the rules:
 * choosing a numeric day clears the ordinal day choices and vice versa, and each weekday checkbox
 * rewrites the integer pattern, which in turn rewrites all checkboxes. Layout completion shows the
 * page for the chosen pattern and ties read-only state to the parent item.
 */
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.Recurrence
{
	public class RecurrenceControl : OblaTec.BW2Browser.BusinessObjects.BusinessItem
	{
		/// <summary>
		/// Same text as WeekDayPatternPropertyName. Appending a DayOfWeek name gives checkbox names
		/// such as "Runtime_WeekDayPatternFriday", the form AssertPatternIsValid spells out
		/// literally.
		/// </summary>
		private const string DayOfWeekPropertyNamePrefix = "Runtime_WeekDayPattern";

		public const string PatternDimensionPropertyName = "Runtime_Pattern_Dimension_ID";
		public const string IntervalPropertyName = "Runtime_Interval";

		public const string WeekDayPatternPropertyName = "Runtime_WeekDayPattern";

		public const string WeekDayDimensionPropertyName = "Runtime_WeekDay_Dimension_ID";
		public const string DayDimensionPropertyName = "Runtime_Day_Dimension_ID";
		public const string DayPropertyName = "Runtime_Day";
		public const string MonthDimensionPropertyName = "Runtime_Month_Dimension_ID";

		public long PatternDimensionId
		{
			get => Properties[PatternDimensionPropertyName].ValueAsInt64;
			set => Properties[PatternDimensionPropertyName].ManagedValue = value;
		}

		public long WeekDayDimensionId
		{
			get => Properties[WeekDayDimensionPropertyName].ValueAsInt64;
			set => Properties[WeekDayDimensionPropertyName].ManagedValue = value;
		}
		
		public long DayDimensionId
		{
			get => Properties[DayDimensionPropertyName].ValueAsInt64;
			set => Properties[DayDimensionPropertyName].ManagedValue = value;
		}

		public long MonthDimensionId
		{
			get => Properties[MonthDimensionPropertyName].ValueAsInt64;
			set => Properties[MonthDimensionPropertyName].ManagedValue = value;
		}

		public int Interval
		{
			get => Properties[IntervalPropertyName].ValueAsInt32;
			set => Properties[IntervalPropertyName].ManagedValue = value;
		}
		public int Day
		{
			get => Properties[DayPropertyName].ValueAsInt32;
			set => Properties[DayPropertyName].ManagedValue = value;
		}

		/// <summary>
		/// The integer is stored first, then each weekday checkbox is set from the decoded
		/// collection. Those checkbox writes would otherwise reach OnPropertyChanged's weekday
		/// branch, which calls SetWeekday and comes back through this setter, so they are made with
		/// SuppressPropertyChanged raised. The finally block lowers it even when Convert.ToByte
		/// throws for a value outside 0–255.
		/// </summary>
		public int WeekDayPattern
		{
			get => Properties[WeekDayPatternPropertyName].ValueAsInt32;
			set
			{
				Properties[WeekDayPatternPropertyName].ManagedValue = value;

				try
				{
					SuppressPropertyChanged = true;
					DayOfWeekCollection calculatedValues = new DayOfWeekCollection(Convert.ToByte(value));
					foreach (var propertyName in WeekDayPropertyNames)
					{
						Properties[propertyName.Key].ManagedValue = calculatedValues.Contains(propertyName.Value);
					}
				}
				finally
				{
					SuppressPropertyChanged = false;
				}
			}
		}
		
		/// <summary>
		/// Each get builds a new collection from WeekDayPattern, so changes to the returned object
		/// count only once it is assigned back, as SetWeekday does.
		/// </summary>
		public DayOfWeekCollection WeekDayCollection
		{
			get => new DayOfWeekCollection(Convert.ToByte(WeekDayPattern));
			set => WeekDayPattern = value.ToPrimeDataValue();
		}

		/// <summary>
		/// While true, SetReadOnly keeps the item read-only whatever the parent's state.
		/// </summary>
		private bool forceReadOnly = false;
		public bool ForceReadOnly
		{
			get => forceReadOnly;
			set
			{
				forceReadOnly = value;
				SetReadOnly();
			}
		}

		/// <summary>
		/// Built once by an immediately invoked lambda: seven entries mapping each checkbox name to
		/// its DayOfWeek, in enum order starting with Sunday.
		/// </summary>
		private static readonly Dictionary<string, DayOfWeek> WeekDayPropertyNames =
			new Func<Dictionary<string, DayOfWeek>>(
				() =>
				{
					Dictionary<string, DayOfWeek> weekDayPropertyNames = new Dictionary<string, DayOfWeek>();
					foreach (DayOfWeek day in Enum.GetValues(typeof(DayOfWeek)))
					{
						weekDayPropertyNames.Add(DayOfWeekPropertyNamePrefix + day, day);
					}
					return weekDayPropertyNames;
				})();
		/// <summary>
		/// Resolves the stored ID to a GUID and maps it; a GUID absent from the factory's table
		/// falls back to Daily, which locks both day fields in UpdateWeekdayChoiceReadOnly.
		/// </summary>
		protected PatternType PatternType =>
			RecurrenceFactory.ConvertGuidToPatternType(Portal.GetItemGUIDbyID(Properties[PatternDimensionPropertyName].ValueAsInt64));


		/// <summary>
		/// Only Monthly and Yearly use a day, and for them exactly one of the two fields stays
		/// editable, chosen by whether an ordinal day dimension is set. Example: Monthly with
		/// DayDimension 0 leaves Day editable and locks the weekday choice; Weekly locks both.
		/// </summary>
		protected void UpdateWeekdayChoiceReadOnly()
		{
			bool isDayOfWeekRelevantForSelectedPatternType = PatternType == PatternType.Monthly || PatternType == PatternType.Yearly;
			bool dayOfWeekHasSpecificDay = Properties[DayDimensionPropertyName].ValueAsInt64 != 0;

			Properties[WeekDayDimensionPropertyName].ReadOnly = !dayOfWeekHasSpecificDay || !isDayOfWeekRelevantForSelectedPatternType;
			Properties[DayPropertyName].ReadOnly = dayOfWeekHasSpecificDay || !isDayOfWeekRelevantForSelectedPatternType;
		}

		protected override void OnCreate()
		{
			base.OnCreate();
			// Runs after base.OnCreate so the runtime properties exist before any accessor or
			// change handler touches them.
			AddProperties();
		}

		private void AddProperties()
		{
			// Each dimension ID property gets a BrowseGUID naming the list its values are picked
			// from; the integer properties hold the interval, the weekday pattern and the numeric
			// day.
			Properties.Add(PatternDimensionPropertyName/* Runtime_Pattern_Dimension_ID*/
				, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID/* 5*/
				, true
				, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal
				, 0).BrowseGUID = Constants.Activities.Objects.RecurrencePattern.Guid;
			Properties.Add(WeekDayDimensionPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = Constants.Activities.Objects.DayOfTheWeek.Guid;
			Properties.Add(DayDimensionPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID,true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = Constants.Activities.Objects.DayOfMonth.Guid;
			Properties.Add(MonthDimensionPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = Constants.Common.Objects.Month.Guid;
			Properties.Add(IntervalPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(WeekDayPatternPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(DayPropertyName, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			AddDayOfWeekProperties();
		}

		private void AddDayOfWeekProperties()
		{
			foreach (string dayOfWeek in WeekDayPropertyNames.Keys)
				Properties.Add(dayOfWeek, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
		}


		/// <summary>
		/// Container and page names in the host layout that UpdatePageVisibility toggles.
		/// </summary>
		private const string PatternDetailsContainerName = "containerPatternDetails";
		private const string YearPatternPageName = "pageYearPattern";
		private const string MonthPatternPageName = "pageMonthPattern";
		private const string WeekPatternPageName = "pageWeekPattern";
		private const string DayPatternPageName = "pageDayPattern";
		private const string NonePatternPageName = "pageNone";

		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();
			// Page visibility and field locks depend on values already loaded, so both are
			// refreshed here; the parent subscription keeps read-only state following later parent
			// changes.
			UpdatePageVisibility();
			UpdateWeekdayChoiceReadOnly();

			if (Parent != null && !Parent.IsClosed)
			{
				Parent.ReadOnlyChanged += (sender) => SetReadOnly();
			}

			SetReadOnly();
		}

		protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			// Numeric Day and the day dimensions are mutually exclusive. A non-empty Day clears
			// both dimensions, and a set DayDimension clears Day. Clearing DayDimension also
			// clears the weekday choice, which UpdateWeekdayChoiceReadOnly locks when no ordinal
			// is set. Any other name is checked against the weekday checkbox names.
			switch (sender.Name)
			{

				case PatternDimensionPropertyName:
					UpdatePageVisibility();
					break;
				case DayPropertyName:
					if (!sender.IsEmpty)
					{
						Properties[WeekDayDimensionPropertyName].ManagedValue = null;
						Properties[DayDimensionPropertyName].ManagedValue = null;
					}
					break;
				case DayDimensionPropertyName:
					if (sender.IsEmpty)
					{
						Properties[WeekDayDimensionPropertyName].ManagedValue = null;
					}
					else
					{
						Properties[DayPropertyName].ManagedValue = null;
					}
					break;

				default:
					if (WeekDayPropertyNames.ContainsKey(sender.Name))
						SetWeekday(Convert.ToBoolean(sender.Value), WeekDayPropertyNames[sender.Name]);
					break;
			}
		}

		private void SetWeekday(bool Checked, DayOfWeek Day)
		{
			// A read-only item ignores checkbox changes, leaving the stored pattern untouched.
			if (ReadOnly)
				return;

			DayOfWeekCollection calculatedValues = WeekDayCollection;
			if (Checked)
				calculatedValues.Add(Day);
			else
				calculatedValues.Remove(Day);

			// Assigning back rewrites the integer and resynchronizes all seven checkboxes through
			// the WeekDayPattern setter.
			WeekDayCollection = calculatedValues;
		}

		protected override void OnPropertyValidate(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, ref object NewValue, ref bool cancel)
		{
			base.OnPropertyValidate(sender, ref NewValue, ref cancel);
			string propertyName = sender.Name;
			// Convert.ToInt32 turns null into 0, so clearing the field is rejected like any
			// non-positive interval; cancel is set whether or not a control was found for the
			// balloon.
			if (propertyName == IntervalPropertyName && Convert.ToInt32(NewValue) <= 0)
			{
				var control = sender.FindControl();
				if (control != null)
					control.BalloonBox(GetCaptionByKey("ValidationRule_Activity_Recurrence_Interval"), String.Empty, "msgbox2", null, null);

				cancel = true;
			}
		}

		protected override void OnSyncUIState(OblaTec.BW2Browser.BusinessObjects.BusinessProperty reason)
		{
			base.OnSyncUIState(reason);

			// A null reason yields null through ?., which matches neither name. Changing the
			// pattern type or the ordinal day re-evaluates which day field is editable.
			if (string.Equals(DayDimensionPropertyName, reason?.Name, StringComparison.InvariantCultureIgnoreCase) ||
				string.Equals(PatternDimensionPropertyName, reason?.Name, StringComparison.InvariantCultureIgnoreCase))
				UpdateWeekdayChoiceReadOnly();
		}

		private void UpdatePageVisibility()
		{
			if (Host == null)
				return;

			// At most one page becomes visible: the one matching the pattern's dimension ID, or
			// pageNone when the ID is 0; any other ID hides them all.
			long patternDimensionId = PatternDimensionId;
			Host.get_Page(PatternDetailsContainerName, MonthPatternPageName).Visible = patternDimensionId == Constants.Activities.Dimensions.RecurrencePatternMonth.Id;
			Host.get_Page(PatternDetailsContainerName, YearPatternPageName).Visible = patternDimensionId == Constants.Activities.Dimensions.RecurrencePatternYear.Id;
			Host.get_Page(PatternDetailsContainerName, WeekPatternPageName).Visible = patternDimensionId == Constants.Activities.Dimensions.RecurrencePatternWeek.Id;
			Host.get_Page(PatternDetailsContainerName, DayPatternPageName).Visible = patternDimensionId == Constants.Activities.Dimensions.RecurrencePatternDay.Id;
			Host.get_Page(PatternDetailsContainerName, NonePatternPageName).Visible = patternDimensionId == 0;

			// Call the CalcScrollVertical to make sure the container
			// takes into account the new content that has appeared.
			Host.CalcScrollVertical();
		}

		private void SetReadOnly()
		{
			// Precedence: forced read-only first, then a missing or closed parent, which also
			// locks, then the parent's own state.
			if (forceReadOnly)
			{
				ReadOnly = true;
				return;
			}

			if (Parent == null || Parent.IsClosed)
			{
				ReadOnly = true;
			}
			else
			{
				// Make sure to sync the read only property with the parent.
				ReadOnly = Parent.ReadOnly;
			}
		}

		/// <summary>
		/// Checks run in order and the first failure throws: no pattern, then a non-positive
		/// interval, then a weekly pattern with no weekday chosen, which is reported against the
		/// Monday checkbox.
		/// </summary>
		public void AssertPatternIsValid()
		{
			if (PatternDimensionId == 0)
				throw new OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException(Properties[PatternDimensionPropertyName], Properties[PatternDimensionPropertyName].FindControl(), null);
			else if (Interval <= 0)
				throw new OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException(Properties[IntervalPropertyName], Properties[IntervalPropertyName].FindControl(), null);
			else if (PatternDimensionId == Constants.Activities.Dimensions.RecurrencePatternWeek.Id)
			{
				if (WeekDayPattern == 0)
					throw new OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException(Properties["Runtime_WeekDayPatternMonday"], Properties["Runtime_WeekDayPatternMonday"].FindControl(), null);
			}
		}
	}
}
