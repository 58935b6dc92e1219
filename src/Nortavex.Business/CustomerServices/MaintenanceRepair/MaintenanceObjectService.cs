/*
 * Keeps the recurrence of a maintenance object's service plan (start, end, pattern, number of
 * occurrences) consistent while it is edited, and stops saves of an invalid pattern. OnCreate adds
 * two runtime properties, sets a default start date on new records, loads the latest generated
 * occurrence, and builds two dictionaries keyed by property; OnPropertyChanged and
 * OnPropertyValidate dispatch through them. A change to the start date or a pattern field
 * recomputes the end date from the count. A change to the end date recomputes the count, and the
 * permanent flag clears and locks both. A hosted RecurrenceControl is filled from these properties
 * and, until occurrences exist, copies its edits back through a name map.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using Nortavex.Business.CustomerServices.Scheduling;
using Nortavex.Business.Recurrence;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using OblaTec.BusinessSuite;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    public class MaintenanceObjectService : BusinessSuiteBase
    {
        /// <summary>
        /// Names in this item's Properties collection; the two Runtime_ names are not part of the
        /// loaded record but are added by OnCreate.
        /// </summary>
        protected const string PropertyNameForPatternDimensionId = "MaintenanceObjectService_RecurrencePattern_Dimension_ID";
        protected const string PropertyNameForInterval = "MaintenanceObjectService_RecurrenceInterval";
        protected const string PropertyNameForWeekDayPattern = "MaintenanceObjectService_RecurrenceWeekDayPattern";
        protected const string PropertyNameForDay = "MaintenanceObjectService_RecurrenceDay";
        protected const string PropertyNameForDayDimensionId = "MaintenanceObjectService_RecurrenceDay_Dimension_ID";
        protected const string PropertyNameForWeekDayDimensionId = "MaintenanceObjectService_RecurrenceWeekDay_Dimension_ID";
        protected const string PropertyNameForMonthDimensionId = "MaintenanceObjectService_RecurrenceMonth_Dimension_ID";
        protected const string PropertyNameForMaintenanceServiceId = "MaintenanceObjectService_MaintenanceService_ID";
        /// <summary>
        /// These two are read from the opened maintenance service item in
        /// OnMaintenanceServiceChanged, not from this item.
        /// </summary>
        protected const string PropertyNameForServicePatternDimensionId = "MaintenanceService_RecurrencePattern_Dimension_ID";
        protected const string PropertyNameForServiceInterval = "MaintenanceService_RecurrenceInterval";
        protected const string PropertyNameForStartDate = "MaintenanceObjectService_RecurrenceStartDate";
        /// <summary>
        /// Read from the Parent item only, to seed a new record's start date.
        /// </summary>
        protected const string PropertyNameForCommissioningDate = "MaintenanceObject_CommissioningDate";
        protected const string PropertyNameForEndDate = "MaintenanceObjectService_RecurrenceEndDate";
        protected const string PropertyNameForIsPermanently = "Runtime_IsPermanently";
        protected const string PropertyNameForCountOfOccurrences = "Runtime_CountOfOccurrences";

        protected const string PropertyNameForMaintenanceObjectId = "MaintenanceObjectService_MaintenanceObject_ID";

        /// <summary>
        /// Time of day given to a start date that has none, so a midnight commissioning date
        /// becomes 09:00 on the same day.
        /// </summary>
        protected static readonly TimeSpan defaultStartTime = TimeSpan.FromHours(9);

        /// <summary>
        /// Maps names raised by RecurrenceControl to this item's properties; the handler attached
        /// in InitRecurrenceControl ignores any control property not listed here.
        /// </summary>
        protected static readonly IDictionary<string, string> mapPropertyNames
            = new Dictionary<string, string>
            {
                {"Runtime_Pattern_Dimension_ID", PropertyNameForPatternDimensionId},
                {"Runtime_Interval", PropertyNameForInterval},
                {"Runtime_WeekDayPattern", PropertyNameForWeekDayPattern},
                {"Runtime_Day", PropertyNameForDay},
                {"Runtime_Day_Dimension_ID", PropertyNameForDayDimensionId},
                {"Runtime_WeekDay_Dimension_ID", PropertyNameForWeekDayDimensionId},
                {"Runtime_Month_Dimension_ID", PropertyNameForMonthDimensionId},

            };

        /// <summary>
        /// Given to RecurrenceFactory.CreateRecurrence so the recurrence reads its fields from this
        /// item. Date and time of the start map to the same property, and so do those of the end,
        /// so one DateTime carries both parts; the no-end flag and the end-after count map to the
        /// runtime properties.
        /// </summary>
        protected static readonly IDictionary<string, string> mapRecurrenceProperties
            = new Dictionary<string, string>
            {
                {"Recurrence_DateStart", PropertyNameForStartDate},
                {"Recurrence_TimeStart", PropertyNameForStartDate},
                {"Recurrence_DateEnd", PropertyNameForEndDate},
                {"Recurrence_TimeEnd", PropertyNameForEndDate},
                {"Recurrence_NoEndDate", PropertyNameForIsPermanently},
                {"Recurrence_EndAfter", PropertyNameForCountOfOccurrences},
                {"Recurrence_Pattern_Dimension_ID", PropertyNameForPatternDimensionId},
                {"Recurrence_Interval", PropertyNameForInterval},
                {"Recurrence_WeekDayPattern", PropertyNameForWeekDayPattern},
                {"Recurrence_Day", PropertyNameForDay},
                {"Recurrence_Month_Dimension_ID", PropertyNameForMonthDimensionId},
                {"Recurrence_Day_Dimension_ID", PropertyNameForDayDimensionId},
                {"Recurrence_WeekDay_Dimension_ID", PropertyNameForWeekDayDimensionId},
            };

        /// <summary>
        /// Set in OnCreate and null before that, which OnPropertyChanged checks; the keys are the
        /// BusinessProperty instances taken from Properties at that time.
        /// </summary>
        private System.Collections.Generic.IDictionary<BusinessProperty, Action<IInteractive, BusinessProperty, object>> propertyChangedActions;

        /// <summary>
        /// A function that returns false makes OnPropertyValidate cancel the new value.
        /// </summary>
        private System.Collections.Generic.IDictionary
            <BusinessProperty, Func<IInteractive, BusinessProperty, object, bool>> propertyValidationFuncs;

        /// <summary>
        /// Null when there is no host, the form host is missing, it holds no RecurrenceControl, or
        /// that control is closed, so callers must check for null.
        /// </summary>
        protected RecurrenceControl RecurrenceControl
        {
            get
            {
                var control = ((this.Host?["formHostRecurrenceControl"] as FormHost)?.BusinessItem as RecurrenceControl);
                if (control == null || control.IsClosed)
                {
                    return null;
                }

                return control;
            }
        }

        /// <summary>
        /// Date of the latest generated occurrence, or null when there is none or the record is
        /// unsaved; it is set only through RefreshLastGeneratedDateTime.
        /// </summary>
        protected DateTime? LastGeneratedDateTime
        {
            get;
            private set;
        }

        /// <summary>
        /// Once true, the start date and the recurrence control are made read-only.
        /// </summary>
        protected bool OccurrencesExist
        {
            get
            {
                return LastGeneratedDateTime.HasValue;
            }
        }

        public DateTime StartDate
        {
            get
            {
                return Properties[PropertyNameForStartDate].ValueAsDateTime;
            }
            set
            {
                Properties[PropertyNameForStartDate].Value = value;
            }
        }

        /// <summary>
        /// Null when the end-date property holds no value, which also means the plan is permanent.
        /// </summary>
        public DateTime? EndDate
        {
            get
            {
                return Properties[PropertyNameForEndDate].ValueAsNullableDateTime;
            }
        }

        #region Overrides of BusinessItem

        /// <summary>
        /// Asks the scheduler to schedule this record's ID; the callback shows the message of
        /// args.Exception through Application.Invoke.
        /// </summary>
        [CallableAction(CallableActionMode.Interactive)]
        public void ScheduleService()
        {
            ExecuteAsInteractive(i =>
                                     {
                                         var scheduler =
                                             ContainerFactory.GetItem<Scheduling.IMaintenanceServiceScheduler>();
                                         scheduler.Schedule(ID,
                                                            args =>
                                                            Application.Invoke(new MethodInvoker(
                                                                                   () => ShowInformation(
                                                                                       args.Exception.Message,
                                                                                       "Prime")),
                                                            null));
                                     });
        }

        /// <summary>
        /// The runtime properties are added before the EnteringEditmode return, so they exist on
        /// both paths; on that path the handler dictionaries stay null, and property events do
        /// nothing.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            var propertyIsPermanently = Properties.Add(PropertyNameForIsPermanently, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean);
            var propertyCountOfOccurrences = Properties.Add(PropertyNameForCountOfOccurrences, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger);

            if (EnteringEditmode)
            {
                return;
            }

            // A new record's start is the parent's commissioning date when the parent is open and
            // has a value for it; otherwise it is the day after today's LastDayOfMonth(), plus
            // defaultStartTime.
            if(ID == 0)
            {
                var commissioningDate = !(Parent == null || Parent.IsClosed
                                          || !Parent.Properties.Exists(PropertyNameForCommissioningDate)
                                          || Parent.Properties[PropertyNameForCommissioningDate].IsEmpty)
                                 ? Parent.Properties[PropertyNameForCommissioningDate].ValueAsDateTime
                                 : DateTime.Today.LastDayOfMonth().AddDays(1).Add(defaultStartTime);

                // A time of exactly 00:00 is treated as no time given and replaced by
                // defaultStartTime.
                if(commissioningDate.TimeOfDay == TimeSpan.Zero)
                {
                    commissioningDate = commissioningDate.Date.Add(defaultStartTime);
                }

                StartDate = commissioningDate;
            }

            RefreshLastGeneratedDateTime();

            // Must run before the next line, because GetCountOfOccurrences reads the permanent
            // flag and returns null when it is set.
            propertyIsPermanently.Value = Properties[PropertyNameForEndDate].IsEmpty;
            propertyCountOfOccurrences.Value = GetCountOfOccurrences();

            // Start date, pattern fields and count each recompute the end date, and the end date
            // recomputes the count. Because OnPropertyChanged suppresses events while a handler
            // runs, the write made by a handler does not trigger the opposite handler and loop.
            propertyChangedActions = new Dictionary<BusinessProperty, Action<IInteractive, BusinessProperty, object>>
                                     {
                                         {
                                             Properties[PropertyNameForMaintenanceServiceId],
                                             OnMaintenanceServiceChanged
                                             },
                                         {Properties[PropertyNameForStartDate], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForPatternDimensionId], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForInterval], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForWeekDayPattern], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForDay], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForDayDimensionId], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForWeekDayDimensionId], (i, p, o) => RefreshEndDate()},
                                         {Properties[PropertyNameForMonthDimensionId], (i, p, o) => RefreshEndDate()},
                                         {propertyCountOfOccurrences, (i, p, o) => RefreshEndDate()},
                                         {propertyIsPermanently, OnIsPermanentlyChanged},
                                         {Properties[PropertyNameForEndDate], (i, p, o) => RefreshCountOfOccurrences()}
                                     };

            // Only the end date and the service ID are validated here; all other properties pass
            // straight through.
            propertyValidationFuncs = new Dictionary<BusinessProperty, Func<IInteractive, BusinessProperty, object, bool>>
                                      {
                                          {
                                              Properties[PropertyNameForEndDate],
                                              ValidateEndDate
                                              },
                                          {
                                              Properties[PropertyNameForMaintenanceServiceId],
                                              ValidateService
                                              },
                                      };
        }

        protected void RefreshLastGeneratedDateTime()
        {
            LastGeneratedDateTime = LoadLastGeneratedDateTime();
        }

        /// <summary>
        /// Returns null for an unsaved record (ID 0). A query result that converts to
        /// default(DateTime) is treated as no occurrence generated.
        /// </summary>
        protected DateTime? LoadLastGeneratedDateTime()
        {
            if (ID == 0)
            {
                return null;
            }

            var sqlLastGenerated = string.Format(@"SELECT MAX([MaintenanceServiceOccurrence_Date]) 
FROM [dbo].[terpMaintenanceServiceOccurrences] 
WHERE [MaintenanceServiceOccurrence_MaintenanceObjectService_ID] = {0}", ID);

            var lastGenerated = Convert.ToDateTime(Portal.GetSQLValue(sqlLastGenerated));

            return lastGenerated == default(DateTime) ? null : (DateTime?)lastGenerated;
        }

        /// <summary>
        /// Skipped when entering edit mode. Otherwise it locks end date and count while the plan is
        /// permanent, locks the start date once occurrences exist, and then loads the current
        /// values into the recurrence control.
        /// </summary>
        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            if (EnteringEditmode)
            {
                return;
            }

            ExecuteAsInteractive(i =>
                                     {
                                         Properties[PropertyNameForEndDate].ReadOnly =
                                             Properties[PropertyNameForIsPermanently].ValueAsBoolean;

                                         Properties[PropertyNameForCountOfOccurrences].ReadOnly =
                                             Properties[PropertyNameForIsPermanently].ValueAsBoolean;

                                         Properties[PropertyNameForStartDate].ReadOnly = OccurrencesExist;

                                         InitRecurrenceControl(RecurrenceControl);
                                     });
        }

        /// <summary>
        /// Runs only if the base did not cancel and the property has a validation function; the
        /// result is captured from inside ExecuteAsInteractive and inverted into cancel.
        /// </summary>
        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);

            if (cancel)
            {
                return;
            }

            if (propertyValidationFuncs == null)
            {
                return;
            }

            if (!propertyValidationFuncs.TryGetValue(sender, out var func))
            {
                return;
            }

            var isValid = false;
            // NewValue is a ref parameter and C# does not allow lambdas to capture it, so it is
            // copied to a local first.
            var value = NewValue;

            ExecuteAsInteractive(i => isValid = func(i, sender, value));

            cancel = !isValid;
        }

        /// <summary>
        /// Handlers run with SuppressPropertyChanged set, so property writes made inside a handler
        /// return early here instead of chaining. The finally block resets the flag even when the
        /// handler throws.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            if (SuppressPropertyChanged)
            {
                return;
            }

            if (propertyChangedActions == null)
            {
                return;
            }

            if (!propertyChangedActions.TryGetValue(sender, out var action))
            {
                return;
            }

            try
            {
                SuppressPropertyChanged = true;

                this.ExecuteAsInteractive(i => action(i, sender, OldValue));
            }
            finally
            {
                SuppressPropertyChanged = false;
            }
        }

        /// <summary>
        /// Validates the pattern by building the recurrence and asking for the next occurrence
        /// after StartDate; any exception becomes a BW2CancelledException with its message. The
        /// comparison that follows is false when either date is null, so a permanent plan or one
        /// without occurrences passes.
        /// </summary>
        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            RecurrenceControl?.AssertPatternIsValid();

            try
            {
                RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties)
                                 .GetNextOccurrence(StartDate, false);
            }
            catch (Exception ex)
            {
                throw new BW2CancelledException($"Invalid recurrence pattern: {ex.Message}");
            }

            if (LastGeneratedDateTime > EndDate)
            {
                throw new LocalizableException("MaintenanceServiceRecurrenceReadOnly",
                                               "Service plan recurrence can not be changes because it has already generated occurrences");
            }
        }

        /// <summary>
        /// Acts only on the first assignment of a service, when the old value is null or 0L and the
        /// new one is nonzero. In that case it copies the service's pattern and interval. Those
        /// writes run while events are suppressed, so the control refresh and RefreshEndDate are
        /// called explicitly at the end.
        /// </summary>
        private void OnMaintenanceServiceChanged(IInteractive interactive, BusinessProperty property, object oldValue)
        {
            oldValue = oldValue ?? 0L;
            if (!oldValue.Equals(0L))
            {
                return;
            }

            if (property.ValueAsInt64 == 0)
            {
                return;
            }

            // Opened read-only; the finally block closes it even if copying a property throws.
            var service = Portal.OpenItem(property.ValueAsInt64, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                Properties[PropertyNameForPatternDimensionId].Value = service.Properties[PropertyNameForServicePatternDimensionId].Value;
                Properties[PropertyNameForInterval].Value = service.Properties[PropertyNameForServiceInterval].Value;
                service.Close();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(service);
            }

            InitRecurrenceControl(RecurrenceControl);
            RefreshEndDate();
        }

        /// <summary>
        /// After the base sets read-only state, the recurrence control is also locked once
        /// occurrences exist.
        /// </summary>
        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            if (OccurrencesExist && RecurrenceControl != null)
            {
                RecurrenceControl.ReadOnly = true;
            }
        }

        /// <summary>
        /// Null or default(DateTime) accepts the value, which clears the end date. An end before
        /// StartDate shows a balloon at the property's control and rejects the value; for example,
        /// an end at 08:00 against a start at 09:00 on the same day is rejected.
        /// </summary>
        private bool ValidateEndDate(IInteractive interactive, BusinessProperty property, object newValue)
        {
            if(newValue == null)
            {
                return true;
            }

            var endDate = (DateTime)newValue;

            if(endDate == default(DateTime))
            {
                return true;
            }

            if(endDate < StartDate)
            {
                property.FindControl()
                        ?.BalloonBox(Portal.Translation.GetTranslationText("ValidationRuleForEndDate"),
                                     icon: "msgbox2");

                return false;
            }

            return true;
        }

        /// <summary>
        /// Never rejects the value. When another active record of the same maintenance object
        /// (other than this ID) uses the same service, it only adds a history entry to the host.
        /// The check is skipped while the item is not visible.
        /// </summary>
        private bool ValidateService(IInteractive interactive, BusinessProperty property, object newValue)
        {
            if(newValue == null)
            {
                return true;
            }

            var maintenanceServiceId = (long)newValue;
            if(maintenanceServiceId == 0)
            {
                return true;
            }

            if (!Visible)
            {
                return true;
            }

            var sql = string.Format(@"SELECT TOP 1 1
FROM terpMaintenanceObjectsServices
WHERE 
	MaintenanceObjectService_MaintenanceObject_ID = {0}
    AND MaintenanceObjectService_MaintenanceService_ID = {1}
    AND MaintenanceObjectService_ID <> {2}
    AND MaintenanceObjectService_Active = 1",
                                    Properties[PropertyNameForMaintenanceObjectId].ValueAsInt64,
                                    maintenanceServiceId,
                                    ID);

            if (Convert.ToInt32(Portal.GetSQLValue(sql)) > 0)
            {
                Host.AddHistoryEntry(PropertyNameForMaintenanceServiceId,
                                     GetCaptionByKey("ValidationRule_MaintenanceObjectService_MaintenanceService_ID"),
                                     "msgbox1");
            }

            return true;
        }

        /// <summary>
        /// Uses the count as the input: a count of 0 or less clears the end date, otherwise the end
        /// date is taken from the recurrence built over the current properties.
        /// </summary>
        private void RefreshEndDate()
        {
            var countOfOccurrences = Properties[PropertyNameForCountOfOccurrences].ValueAsInt32;

            Properties[PropertyNameForEndDate].Value = GetEndDate(countOfOccurrences);
        }

        private void RefreshCountOfOccurrences()
        {
            Properties[PropertyNameForCountOfOccurrences].Value = GetCountOfOccurrences();
        }

        /// <summary>
        /// Setting the flag clears end date and count and locks them; clearing it only unlocks them
        /// and leaves them empty for the user to fill.
        /// </summary>
        private void OnIsPermanentlyChanged(IInteractive interactive, BusinessProperty property, object oldValue)
        {
            var endDate = Properties[PropertyNameForEndDate];
            var countOfOccurrences = Properties[PropertyNameForCountOfOccurrences];

            if (property.ValueAsBoolean)
            {
                endDate.Value = null;
                countOfOccurrences.Value = null;
            }

            endDate.ReadOnly = property.ValueAsBoolean;
            countOfOccurrences.ReadOnly = property.ValueAsBoolean;
        }

        /// <summary>
        /// Pattern and interval are always copied; the optional fields are copied only when
        /// non-null, so otherwise the control keeps its own values. When occurrences exist, the
        /// control is made read-only and no change handler is attached.
        /// </summary>
        private void InitRecurrenceControl(RecurrenceControl recurrenceControl)
        {
            if (recurrenceControl == null || recurrenceControl.IsClosed)
            {
                return;
            }

            recurrenceControl.PatternDimensionId = Properties[PropertyNameForPatternDimensionId].ValueAsInt64;
            recurrenceControl.Interval = Properties[PropertyNameForInterval].ValueAsInt32;
            if (Properties[PropertyNameForWeekDayPattern].Value != null)
            {
                recurrenceControl.WeekDayPattern = Properties[PropertyNameForWeekDayPattern].ValueAsInt32;
            }

            if (Properties[PropertyNameForDay].Value != null)
            {
                recurrenceControl.Day = Properties[PropertyNameForDay].ValueAsInt32;
            }

            if (Properties[PropertyNameForDayDimensionId].Value != null)
            {
                recurrenceControl.DayDimensionId = Properties[PropertyNameForDayDimensionId].ValueAsInt64;
            }

            if (Properties[PropertyNameForWeekDayDimensionId].Value != null)
            {
                recurrenceControl.WeekDayDimensionId = Properties[PropertyNameForWeekDayDimensionId].ValueAsInt64;
            }

            if (Properties[PropertyNameForMonthDimensionId].Value != null)
            {
                recurrenceControl.MonthDimensionId = Properties[PropertyNameForMonthDimensionId].ValueAsInt64;
            }

            recurrenceControl.ReadOnly = OccurrencesExist;

            if(recurrenceControl.ReadOnly)
            {
                return;
            }

            // Each mapped control change is written into this item and passes through
            // OnPropertyChanged, so, for example, a new interval from the control recomputes the
            // end date.
            recurrenceControl.PropertyChanged += (s, o) =>
                                                  {
                                                      if (!mapPropertyNames.TryGetValue(s.Name, out var targetPropertyName))
                                                      {
                                                          return;
                                                      }

                                                      Properties[targetPropertyName].Value = s.Value;
                                                  };
        }

        /// <summary>
        /// Returns null when the plan is permanent, has no end date or has no pattern; otherwise
        /// the count is the recurrence's EffectiveNumberOfOccurrences between start and end.
        /// </summary>
        private int? GetCountOfOccurrences()
        {

            if (Properties[PropertyNameForIsPermanently].ValueAsBoolean)
            {
                return null;
            }

            if (Properties[PropertyNameForEndDate].IsEmpty)
            {
                return null;
            }

            if (Properties[PropertyNameForPatternDimensionId].IsEmpty)
            {
                return null;
            }

            var recurrence = RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties);

            return recurrence?.EffectiveNumberOfOccurrences;
        }

        /// <summary>
        /// The argument only gates the result. The recurrence reads the count itself through the
        /// Recurrence_EndAfter mapping, so with a count of 3 the result is the date of the third
        /// occurrence that the recurrence computes.
        /// </summary>
        private DateTime? GetEndDate(int countOfOccurrences)
        {
            if(countOfOccurrences <= 0)
            {
                return null;
            }

            return RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties)
                                    ?.EffectiveEndDate;
        }

        #endregion

    }
}
